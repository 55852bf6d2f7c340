' A console process checks a fixed request file every three seconds. It reads the file's OPERATION
' element and hands the loaded XML and a connection string to a Batch ship run or a BatchCancel
' run. The connection string comes from the app settings, with a built-in fallback. A second
' thread shows a tray icon, and its menu is the only thing that ends the endless loop in Main.
Imports System.Threading
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml

Imports System.Security
Imports System.Security.Cryptography
Imports System.Web
Imports System.Runtime.InteropServices
Imports System.Reflection


Module Module1
    Public shippingcon, updateshippingcon As SqlConnection
    Public responsecount As Integer = 0
    Public Declare Function GetConsoleTitle Lib "kernel32" Alias "GetConsoleTitleA" (ByVal lpConsoleTitle As String, ByVal nSize As Integer) As Integer
    Public Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    Public Declare Function ShowWindow Lib "user32" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer
    Private Const SW_HIDE As Integer = 0
    Private Const SW_SHOWNORMAL As Integer = 1
    Private Const SW_NORMAL As Integer = 1
    Private Const SW_SHOWMINIMIZED As Integer = 2

    Public count As Integer = 0
    Public str As String = String.Empty
    Private objSaveShipment As New SaveShipment
    Private contextmenu As New System.Windows.Forms.ContextMenu
    Private ts_process As Threading.ThreadStart()
    Private notify As System.Windows.Forms.NotifyIcon

    Sub Main(ByVal args() As String)
        Try
            ' If returns the app setting unless it is Nothing. If reading the setting throws, the
            ' empty catch leaves str as String.Empty, and each batch then receives that empty
            ' string.
            str = If(ConfigurationManager.AppSettings("ConnectionString"), "MultipleActiveResultSets=True; Integrated Security=SSPI; Data Source=dbhost.example\X3V6;" _
                   & "Initial Catalog=XCarrier_Dev1;")
        Catch ex As Exception
        End Try

        Try
            ' The tray runs on its own thread because Application.Run blocks its thread with a
            ' message loop, while Main must keep looping.
            Dim taskbar As New Threading.Thread(New ThreadStart(AddressOf TaskBarProcess))
            taskbar.Start()
        Catch ex As Exception

        End Try
        Do While (True)
            Dim doc As New XmlDocument()
            Try
                If (System.IO.File.Exists("c:\Shipping\ECS\Request\BatchProcess.xml") = True) Then
                    doc.Load("c:\Shipping\ECS\Request\BatchProcess.xml")
                    Dim method As String = String.Empty
                    ' Only the first OPERATION element is read. If there is none, InnerText throws
                    ' before the delete, so the file stays in place and is read again on the next
                    ' pass.
                    method = doc.GetElementsByTagName("OPERATION")(0).InnerText
                    ' The request is already loaded into doc, so the file is deleted before
                    ' the batch runs. This keeps the next pass from picking up the same
                    ' request. A failed delete goes to the handler below, so the request does
                    ' not run until its file can be removed.
                    System.IO.File.Delete("c:\Shipping\ECS\Request\BatchProcess.xml")
                    ' ToUpper makes the match case-insensitive, so "ship" and "Ship" both start a
                    ' ship batch. Any other value matches neither branch, and the request is
                    ' dropped because its file is already deleted.
                    If method.ToUpper = "SHIP" Then
                        Dim obj As New Batch
                        obj.connectionstring = str
                        obj.xml = doc
                        Console.WriteLine("Entered in Ship method")
                        obj.statBatch()
                    ElseIf method.ToUpper = "CANCEL" Then
                        Dim obj As New BatchCancel
                        obj.connectionstring = str
                        obj.xml = doc
                        Console.WriteLine("Entered in Cancel method")
                        obj.statBatchCancel()
                    End If
                Else
                    ' The loop sleeps when no request file is waiting or a pass failed. After a
                    ' batch it checks again at once.
                    Thread.Sleep(3000)
                End If
            Catch ex As Exception
                Console.WriteLine("Error in reading xml" & ex.Message)
                Thread.Sleep(3000)
            End Try
        Loop
    End Sub

    Private Sub TaskBarProcess()
        Dim menuItem1 As New System.Windows.Forms.MenuItem("Stop Process", New System.EventHandler(AddressOf Menu_OnExit))
        contextmenu.MenuItems.Add(menuItem1)

        notify = New System.Windows.Forms.NotifyIcon()
        notify.Text = "ECS_BG_Thread_UPS 2.4"
        notify.ContextMenu = contextmenu
        notify.Icon = System.Drawing.SystemIcons.Application
        notify.Visible = True
        ' Application.Run with no form keeps this thread pumping messages so the icon and its menu
        ' respond.
        System.Windows.Forms.Application.Run()


    End Sub

    ''' <summary>
    ''' The icon is hidden and disposed so it leaves the notification area. Then End stops the whole
    ''' process, including Main's loop.
    ''' </summary>
    Private Sub Menu_OnExit(ByVal sender As Object, ByVal e As EventArgs)
        notify.Visible = False
        notify.Dispose()
        End
    End Sub

End Module
