Imports System.Reflection
Imports System.Threading

' Runs the program as a user starts it, in a process of its own: a copy of the test output folder
' (the program, its data and the stand-ins) in a temporary folder, with the stand-in sites served
' from this process. The steps of a test, a Shared Sub of its class, run in that process beside
' the program (ChildProcess): they answer the program's dialogs and look at its window.
Public Class ProgramRun
    Implements IDisposable

    Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "ddrsm-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly SitesData As String = IO.Path.Combine(Folder, "sites")
    Private ReadOnly port As Integer
    Private ReadOnly sites As Sites.Server

    Public Sub New()
        Copy(AppDomain.CurrentDomain.BaseDirectory, Folder)
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        sites = New Sites.Server(port, SitesData)
    End Sub

    Private Shared Sub Copy(source As String, target As String)
        IO.Directory.CreateDirectory(target)
        For Each file As String In IO.Directory.GetFiles(source)
            IO.File.Copy(file, IO.Path.Combine(target, IO.Path.GetFileName(file)))
        Next
        For Each folder As String In IO.Directory.GetDirectories(source)
            Copy(folder, IO.Path.Combine(target, IO.Path.GetFileName(folder)))
        Next
    End Sub

    ' A file of the program's folder, by its path there.
    Public Function File(path As String) As String
        Return IO.Path.Combine(Folder, path)
    End Function

    ' Runs the steps in a new process of the program and fails with what went wrong there.
    Public Sub Run(testClass As Type, steps As String)
        Dim info As New ProcessStartInfo("mono", String.Join(" ", "DDR_Score_Manager_For_Windows.Tests.exe", testClass.FullName, steps, port)) With {
            .WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("FONTCONFIG_FILE") = File("fonts.conf")
        info.EnvironmentVariables("MONO_BROWSER_ENGINE") = "webkit"
        info.EnvironmentVariables("BROWSER_SITES_URL") = "http://127.0.0.1:" & port
        Using child As Process = Process.Start(info)
            Dim errors = child.StandardError.ReadToEndAsync()
            Dim output = child.StandardOutput.ReadToEndAsync()
            If Not child.WaitForExit(60000) Then child.Kill()
            Assert.True(child.HasExited AndAlso child.ExitCode = 0, steps & " failed:" & vbLf & errors.Result & output.Result)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        sites.Dispose()
        IO.Directory.Delete(Folder, True)
    End Sub

End Class

' The test process started by ProgramRun, in the program's folder.
Public Module ChildProcess

    <STAThread>
    Function Main(args() As String) As Integer
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        DDR_Score_Manager_For_Windows.My.MySettings.Default("UpdateHost") = "http://127.0.0.1:" & args(2) & "/updates/"
        Try
            Type.GetType(args(0)).GetMethod(args(1)).Invoke(Nothing, Nothing)
            Return 0
        Catch ex As TargetInvocationException
            Console.Error.WriteLine(ex.InnerException)
            Return 1
        End Try
    End Function

    ' Starts the program through its own Main and runs the steps beside it; returns when the
    ' program has ended. A step that fails ends the process.
    Sub RunProgram(steps As Action)
        Dim worker As New Thread(
            Sub()
                Try
                    steps()
                Catch ex As Exception
                    Console.Error.WriteLine(ex)
                    Environment.Exit(1)
                End Try
            End Sub) With {.IsBackground = True}
        worker.Start()
        DDR_Score_Manager_For_Windows.My.MyApplication.Main(New String() {})
        Assert.True(worker.Join(30000), "the steps did not end with the program")
    End Sub

    Private ReadOnly answered As New HashSet(Of Form)

    ' Waits for the next dialog and answers it as a user does: types the text into its box, if
    ' given, and clicks the button with that caption. Returns the dialog's message.
    Function Answer(button As String, Optional text As String = Nothing) As String
        Dim dialog As Form = WaitFor(Function() Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal AndAlso f.Visible AndAlso Not answered.Contains(f)))
        answered.Add(dialog)
        Dim message As String = Nothing
        dialog.Invoke(Sub()
                          Dim controls = All(dialog)
                          ' A message box draws its text itself and keeps it in a field of its own.
                          Dim drawn = dialog.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                          message = String.Join(vbLf, controls.OfType(Of Label).Select(Function(l) l.Text).Concat({dialog.Text, drawn?.GetValue(dialog)}))
                          If text IsNot Nothing Then controls.OfType(Of TextBox).Single().Text = text
                          controls.OfType(Of Button).Single(Function(b) b.Text.Replace("&", "") = button).PerformClick()
                      End Sub)
        Return message
    End Function

    ' The fields of each line of a chart list or score sheet, as the program reads them.
    Function Records(path As String) As List(Of String())
        Return IO.File.ReadAllLines(path).Select(Function(l) l.Split({", "}, StringSplitOptions.None)).ToList()
    End Function

    Function All(parent As Control) As List(Of Control)
        Dim found As New List(Of Control)
        For Each child As Control In parent.Controls
            found.Add(child)
            found.AddRange(All(child))
        Next
        Return found
    End Function

    ' The main window once its start has ended.
    Function MainWindow() As DDR_Score_Manager_For_Windows.Form1
        Dim form = WaitFor(Function() Application.OpenForms.OfType(Of DDR_Score_Manager_For_Windows.Form1).FirstOrDefault(Function(f) Field(Of ToolStripMenuItem())(f, "Menu_Rival_Item")(10) IsNot Nothing))
        form.Invoke(Sub() Application.DoEvents())
        Return form
    End Function

    ' Closes the window a moment after the last step, as a user does: a window closed while the
    ' handler that showed a dialog is still unwinding leaves Mono's message loop running.
    Sub CloseWindow(form As Form)
        Thread.Sleep(1000)
        form.Invoke(New MethodInvoker(AddressOf form.Close))
    End Sub

    ' Runs f on the window's thread.
    Function OnUi(Of T)(form As Form, f As Func(Of T)) As T
        Return CType(form.Invoke(f), T)
    End Function

    ' A private field of the object, as the program set it (a WithEvents field is kept as _name).
    Function Field(Of T)(target As Object, name As String) As T
        Dim flags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
        Return CType((If(target.GetType().GetField(name, flags), target.GetType().GetField("_" & name, flags))).GetValue(target), T)
    End Function

    Function WaitFor(Of T As Class)(probe As Func(Of T)) As T
        Dim until As Date = Now.AddSeconds(30)
        Do
            Try
                Dim found As T = probe()
                If found IsNot Nothing Then Return found
            Catch ex As InvalidOperationException
                ' The list of open forms changed while it was read.
            End Try
            Thread.Sleep(100)
        Loop While Now < until
        Throw New TimeoutException("waited 30 s in vain")
    End Function

End Module
