''' <summary>
''' Runs the program's main window on its own STA thread, as the start does, and closes every
''' message box or dialog that the program opens, keeping their texts.
''' </summary>
Public Class ProgramSession
    Public ReadOnly Messages As New List(Of String)
    Public Window As Form1
    ' Given a window that the program opened, answers it (a dialog, a help window) and returns True;
    ' the windows it leaves are closed.
    Public Answer As Func(Of Form, Boolean) = Function(f) False

    Public Shared Function Run(body As Action(Of ProgramSession)) As ProgramSession
        Dim session As New ProgramSession()
        Dim failure As Exception = Nothing
        Dim ui As New Thread(
            Sub()
                Try
                    Dim closer As New System.Windows.Forms.Timer With {.Interval = 100}
                    AddHandler closer.Tick, Sub() session.CloseOtherForms()
                    closer.Start()
                    session.Window = New Form1()
                    session.Window.Show()
                    Pump(400)
                    body(session)
                    closer.Stop()
                    session.Answer = Function(f) False
                    session.CloseOtherForms()
                    session.Window.Close()
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ui.Join()
        If failure IsNot Nothing Then Throw New Exception("UI thread failed", failure)
        Return session
    End Function

    Public Shared Sub Pump(milliseconds As Integer)
        Dim until = DateTime.Now.AddMilliseconds(milliseconds)
        While DateTime.Now < until
            Application.DoEvents()
            Thread.Sleep(10)
        End While
    End Sub

    Private Sub CloseOtherForms()
        For Each open As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not TypeOf open Is Form1 AndAlso Not Answer(open) Then
                Dim textField = open.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Messages.Add(open.Text & " | " & If(textField Is Nothing, "", CStr(textField.GetValue(open))))
                open.Close()
            End If
        Next
    End Sub

    Public Sub Click(buttonName As String)
        CType(Window.Controls.Find(buttonName, True)(0), Button).PerformClick()
        Pump(200)
    End Sub

    Public Function Find(controlName As String) As Control
        Return Window.Controls.Find(controlName, True)(0)
    End Function

    ' A click on a label (help labels, folder icons) or any control, through its Click handlers.
    Public Shared Sub ClickOn(target As Control)
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(target, {EventArgs.Empty})
    End Sub

    ' Answers the next file or folder dialog with a path, as a user choosing it and pressing Open or OK.
    Public Sub ChooseInNextDialog(chosenPath As String)
        Answer = Function(dialog)
                     Dim owner = dialog.GetType().GetField("owner", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                     If owner Is Nothing Then Return False
                     Answer = Function(f) False
                     Dim picker = owner.GetValue(dialog)
                     If TypeOf picker Is FolderBrowserDialog Then
                         CType(picker, FolderBrowserDialog).SelectedPath = chosenPath
                     Else
                         dialog.Controls.OfType(Of ComboBox)().Last(Function(c) c.GetType() Is GetType(ComboBox)).Text = chosenPath
                     End If
                     dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = "Open" Or b.Text = "OK").PerformClick()
                     Return True
                 End Function
    End Sub
End Class

''' <summary>
''' The program's root is the folder of the running executable (here the test host's); the example
''' data set is laid there as the README says, and taken away after each test.
''' </summary>
Public Class ExampleRoot
    Implements IDisposable
    Public Shared ReadOnly Root As String = Application.StartupPath
    Private Shared ReadOnly Source As String = Path.Combine(Path.GetDirectoryName(New Uri(GetType(ExampleRoot).Assembly.CodeBase).LocalPath), "example")

    Public Sub New()
        Dispose()
        For Each file In Directory.GetFiles(Source, "*", SearchOption.AllDirectories)
            Dim target = Path.Combine(Root, file.Substring(Source.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            IO.File.Copy(file, target, True)
        Next
    End Sub

    Public Function PathOf(relativePath As String) As String
        Return Path.Combine(Root, relativePath)
    End Function

    ' Rewrites one cell (row, column, from 1) of the example's parameters file.
    Public Sub SetParameter(row As Integer, column As Integer, value As String)
        Dim lines = IO.File.ReadAllLines(PathOf("_Q-Traf_parameters/parameters.csv"))
        Dim cells = lines(row - 1).Split(","c)
        cells(column - 1) = If(value = "", "", """" & value & """")
        lines(row - 1) = String.Join(",", cells)
        IO.File.WriteAllLines(PathOf("_Q-Traf_parameters/parameters.csv"), lines)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each folder In {"_Q-Traf_parameters", "_traffic_model_data", "_out_results"}
            If Directory.Exists(PathOf(folder)) Then Directory.Delete(PathOf(folder), True)
        Next
    End Sub
End Class
