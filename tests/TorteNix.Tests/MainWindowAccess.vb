Imports System.Reflection

' Reaches the main window's private fields and methods, the way its own menus and events do.
Friend Module MainWindowAccess

    Friend Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic

    Friend Function GetValue(form As Form1, name As String) As Object
        Dim field = GetType(Form1).GetField(name, Flags)
        If field IsNot Nothing Then Return field.GetValue(form)
        Return GetType(Form1).GetProperty(name, Flags).GetValue(form)
    End Function

    Friend Function Run(form As Form1, name As String, ParamArray args As Object()) As Object
        Return GetType(Form1).GetMethod(name, Flags).Invoke(form, args)
    End Function
End Module
