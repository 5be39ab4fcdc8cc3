''' <summary>
''' Stand-in for the Internet Explorer control wrapper (AxSHDocVw.AxWebBrowser): a plain read-only
''' text control that fetches the page with WebClient, shows its text (or the error), and then
''' raises DocumentComplete.
''' </summary>
Public Class AxWebBrowser
    Inherits TextBox

    Public Event DocumentComplete(ByVal sender As Object, ByVal e As DWebBrowserEvents2_DocumentCompleteEvent)

    Public ReadOnly Property LocationURL As String

    Public Sub New()
        Multiline = True
        [ReadOnly] = True
        ScrollBars = ScrollBars.Vertical
    End Sub

    Public Sub Navigate(ByVal URL As String)
        Dim Client As New Net.WebClient
        AddHandler Client.DownloadStringCompleted, Sub(sender, e) Loaded(URL, If(e.Error Is Nothing, e.Result, e.Error.Message))
        Try
            Client.DownloadStringAsync(New Uri(URL))
        Catch ex As Exception
            Loaded(URL, ex.Message)
        End Try
    End Sub

    Private Sub Loaded(ByVal URL As String, ByVal Page As String)
        Text = System.Text.RegularExpressions.Regex.Replace(Page, "<[^>]*>", "").Trim()
        _LocationURL = URL
        RaiseEvent DocumentComplete(Me, New DWebBrowserEvents2_DocumentCompleteEvent(Nothing, URL))
    End Sub
End Class

Public Class DWebBrowserEvents2_DocumentCompleteEvent
    Public pDisp As Object
    Public uRL As Object

    Public Sub New(ByVal pDisp As Object, ByVal uRL As Object)
        Me.pDisp = pDisp
        Me.uRL = uRL
    End Sub
End Class
