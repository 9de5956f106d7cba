Partial Class HelpForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly lstTopics As New ListBox()
    Private ReadOnly browser As New WebBrowser()
End Class
