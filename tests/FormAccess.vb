Imports System.Reflection
Imports System.Runtime.ExceptionServices

''' <summary>
''' Reaches the forms' private members by reflection, raises control events as a click would, and
''' pumps the window's messages while one of the form's async methods runs.
''' </summary>
Module FormAccess
    Private Const Members As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

    Function OpenForm1() As Form1
        Dim form As New Form1()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ' WithEvents fields are properties over a hidden field; plain fields are read directly.
    Function GetMember(Of T)(target As Object, name As String) As T
        Dim field = target.GetType().GetField(name, Members)
        If field IsNot Nothing Then Return CType(field.GetValue(target), T)
        Return CType(target.GetType().GetProperty(name, Members).GetValue(target), T)
    End Function

    Sub SetMember(target As Object, name As String, value As Object)
        target.GetType().GetField(name, Members).SetValue(target, value)
    End Sub

    Function CallMethod(target As Object, name As String, ParamArray args() As Object) As Object
        Try
            Return target.GetType().GetMethod(name, Members).Invoke(target, args)
        Catch ex As TargetInvocationException
            ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            Throw
        End Try
    End Function

    ' Raises a control event (OnClick, OnMouseEnter…) the way the window does for a user.
    Sub Raise(control As Control, onEvent As String)
        GetType(Control).GetMethod(onEvent, Members).Invoke(control, {EventArgs.Empty})
    End Sub

    Sub RunAsync(target As Object, name As String, ParamArray args() As Object)
        WaitFor(DirectCast(CallMethod(target, name, args), Task), name)
    End Sub

    Sub WaitFor(task As Task, name As String)
        Dim deadline = DateTime.Now.AddMinutes(1)
        While Not task.IsCompleted AndAlso DateTime.Now < deadline
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        Assert.IsTrue(task.IsCompleted, name & " did not end within a minute")
        task.GetAwaiter().GetResult()
    End Sub
End Module
