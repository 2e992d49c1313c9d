' Runs form code under Xvfb, recording and closing the message boxes it shows.
Imports System.Reflection
Imports System.Windows.Forms

Friend Module Ui
    ''' <summary>
    ''' Non-public instance members, used to reach the forms' controls, handlers and fields.
    ''' </summary>
    Friend Const Flags = BindingFlags.NonPublic Or BindingFlags.Instance

    Friend Function Field(Of T)(form As Object, name As String) As T
        ' Controls are read as properties because Visual Basic exposes WithEvents members as
        ' properties.
        Return CType(form.GetType().GetProperty(name, Flags).GetValue(form), T)
    End Function

    Friend Function Invoke(form As Object, method As String, ParamArray args As Object()) As Object
        ' Finds a non-public instance method by name and returns its result, Nothing for a Sub.
        Return form.GetType().GetMethod(method, Flags).Invoke(form, args)
    End Function

    ''' <summary>Runs the action, then pumps messages until done() or 15 s; message boxes are recorded and closed.</summary>
    Friend Function WithMessageBoxes(action As Action, Optional done As Func(Of Boolean) = Nothing) As List(Of String)
        Dim shown As New List(Of String)
        ' A Windows Forms timer fires on the UI thread even inside a modal box's own message loop,
        ' so boxes the action opens are caught while the action is still running.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name.Contains("MessageBox")).ToList()
                                       ' Every non-null string field of the box is recorded; the
                                       ' tests look for the message text among them.
                                       shown.AddRange(box.GetType().GetFields(Flags).Where(Function(f) f.FieldType Is GetType(String)).Select(Function(f) CStr(f.GetValue(box))).Where(Function(s) s IsNot Nothing))
                                       box.Close()
                                   Next
                               End Sub
        timer.Start()
        action()
        Dim until = DateTime.Now.AddSeconds(15)
        ' Without done the loop is skipped; with it, pumping stops once done is true, a box has
        ' been recorded or 15 seconds have passed.
        While done IsNot Nothing AndAlso Not done() AndAlso shown.Count = 0 AndAlso DateTime.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        timer.Stop()
        Return shown
    End Function
End Module
