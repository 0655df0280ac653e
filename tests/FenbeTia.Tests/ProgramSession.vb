''' <summary>
''' Runs the program's main window on its own STA thread, as the start does, and closes every
''' message box or dialog that the program opens, keeping their texts.
''' </summary>
Public Class ProgramSession
    Public ReadOnly Messages As New List(Of String)
    Public Window As Form1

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
            If open IsNot Window Then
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
End Class
