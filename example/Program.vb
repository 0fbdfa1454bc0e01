' Usage: example PAGE TAG NAME=VALUE. Opens PAGE in a WebBrowser control on a form, prints the text of
' the TAG element whose attribute NAME equals VALUE, clicks it and prints where it lands.
Module Program
    Sub Main(ByVal args As String())
        Dim control As New WebBrowser
        Dim form As New Form
        form.Controls.Add(control)
        Dim browser As New Security.WebBrowser(control)
        control.Navigate(args(0))
        browser.IsLoadcomSuccess()
        Console.WriteLine(browser.GetElementInnerText(args(1), args(2)))
        browser.ClickEmenent(args(1), args(2))
        browser.IsLoadcomSuccess()
        Console.WriteLine(control.Url)
        Console.WriteLine(control.Document.Body.InnerText)
    End Sub
End Module
