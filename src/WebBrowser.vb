''' <summary>
''' Wraps a WinForms WebBrowser control to post form data, wait for pages to load, and find, click
''' or read elements on the loaded page. Lookups come in two styles: the plain methods take a
''' "name=value" string and compare that attribute case-insensitively, and the "2" variants search
''' for a substring in each element's OuterHtml. Every waiting method pumps the message loop with
''' Application.DoEvents on the calling thread, so they must run on the control's UI thread, and
''' re-entrant UI events can fire while they wait. Image helpers either copy a rendered element
''' through the clipboard or download the image directly.
''' </summary>
Public Class WebBrowser
    Dim VWebbrowser As System.Windows.Forms.WebBrowser
    Public Sub New(ByRef Webbrowser As System.Windows.Forms.WebBrowser)
        VWebbrowser = Webbrowser
    End Sub

    ''' <summary>
    ''' Encodes postdata as UTF-8 bytes, navigates with an empty target frame and the optional extra
    ''' headers, then spins DoEvents until ReadyState is Complete with no timeout, and returns the
    ''' body's inner HTML.
    ''' </summary>
    Public Function WebBrowserPostData(ByVal url As String, ByVal postdata As String, Optional ByVal head As String = "") As String
        Dim Postd As Byte() = System.Text.Encoding.UTF8.GetBytes(postdata)
        With Me.VWebbrowser
            .Navigate(url, "", Postd, head)
            While .ReadyState <> WebBrowserReadyState.Complete
                Application.DoEvents()
            End While
            Return .Document.Body.InnerHtml
        End With
    End Function
    ''' <summary>
    ''' Clicks every element of the given tag whose attribute matches, not just the first;
    ''' Attributesgl must contain "=", otherwise Split(...)(1) throws, and a value with a second "="
    ''' is cut there. Example: "id=Submit" matches id="submit". When default_document is Nothing,
    ''' the control's current document is searched, which lets callers pass a frame's document.
    ''' </summary>
    Public Sub ClickEmenent(ByVal Tagnmae As String, ByVal Attributesgl As String, Optional ByVal default_document As HtmlDocument = Nothing)
        Dim sdocument As HtmlDocument = Nothing
        If Not IsNothing(default_document) Then sdocument = default_document Else sdocument = Me.VWebbrowser.Document
        Dim bluList As HtmlElementCollection = sdocument.Body.GetElementsByTagName(Tagnmae)
        Dim AttributesName As String
        Dim AttributesValue As String
        For Each hi As HtmlElement In bluList
            AttributesName = Attributesgl.Split("=")(0)
            AttributesValue = Attributesgl.Split("=")(1)
            If Not IsNothing(hi) AndAlso Not IsNothing(hi.GetAttribute(AttributesName)) AndAlso hi.GetAttribute(AttributesName).ToLower = AttributesValue.ToLower Then
                hi.InvokeMember("click")
            End If
        Next
    End Sub
    ''' <summary>
    ''' Substring variant: clicks every element whose lowercased OuterHtml contains the lowercased
    ''' Attributesgl, so a fragment such as a class name or part of an onclick handler can match
    ''' more elements than intended.
    ''' </summary>
    Public Sub ClickEmenent2(ByVal Tagnmae As String, ByVal Attributesgl As String, Optional ByVal default_document As HtmlDocument = Nothing)
        Dim sdocument As HtmlDocument = Nothing
        If Not IsNothing(default_document) Then sdocument = default_document Else sdocument = Me.VWebbrowser.Document
        Dim bluList As HtmlElementCollection = sdocument.Body.GetElementsByTagName(Tagnmae)
        For Each hi As HtmlElement In bluList
            If Not IsNothing(hi) Then
                If hi.OuterHtml.ToLower.IndexOf(Attributesgl.ToLower) > -1 Then
                    hi.InvokeMember("click")
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns the first element of the tag whose named attribute equals the value
    ''' case-insensitively, or Nothing when none matches; only the control's main document is
    ''' searched.
    ''' </summary>
    Public Function GetElement(ByVal Tagnmae As String, ByVal Attributesgl As String) As HtmlElement
        Dim sdocument As HtmlDocument = Me.VWebbrowser.Document
        Dim bluList As HtmlElementCollection = sdocument.Body.GetElementsByTagName(Tagnmae)
        Dim AttributesName As String
        Dim AttributesValue As String
        For Each hi As HtmlElement In bluList
            AttributesName = Attributesgl.Split("=")(0)
            AttributesValue = Attributesgl.Split("=")(1)
            If Not IsNothing(hi) AndAlso Not IsNothing(hi.GetAttribute(AttributesName)) AndAlso hi.GetAttribute(AttributesName).ToLower = AttributesValue.ToLower Then
                Return hi
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first element whose OuterHtml contains Attributesgl, ignoring case, or Nothing.
    ''' </summary>
    Public Function GetElement2(ByVal Tagnmae As String, ByVal Attributesgl As String) As HtmlElement
        Dim sdocument As HtmlDocument = Me.VWebbrowser.Document
        Dim bluList As HtmlElementCollection = sdocument.Body.GetElementsByTagName(Tagnmae)
        For Each hi As HtmlElement In bluList
            If Not IsNothing(hi) Then
                If hi.OuterHtml.ToLower.IndexOf(Attributesgl.ToLower) > -1 Then
                    Return hi
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Locates the element by the "name=value" pair in Attributesgl, then returns a different
    ''' attribute, AttributesName, from that first match; Nothing means no element matched.
    ''' </summary>
    Public Function GetAttributesValue(ByVal Tagnmae As String, ByVal Attributesgl As String, ByVal AttributesName As String) As String
        Dim sdocument As HtmlDocument = Me.VWebbrowser.Document
        Dim bluList As HtmlElementCollection = sdocument.Body.GetElementsByTagName(Tagnmae)
        Dim default_name As String
        Dim Value As String
        For Each hi As HtmlElement In bluList
            default_name = Attributesgl.Split("=")(0)
            Value = Attributesgl.Split("=")(1)
            If Not IsNothing(hi) AndAlso Not IsNothing(hi.GetAttribute(AttributesName)) AndAlso Not IsNothing(hi.GetAttribute(default_name)) AndAlso hi.GetAttribute(default_name).ToLower = Value.ToLower Then
                Return hi.GetAttribute(AttributesName)
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Same as GetAttributesValue but locates the element by a case-insensitive OuterHtml
    ''' substring.
    ''' </summary>
    Public Function GetAttributesValue2(ByVal Tagnmae As String, ByVal Attributesgl As String, ByVal AttributesName As String) As String
        Dim sdocument As HtmlDocument = Me.VWebbrowser.Document
        Dim bluList As HtmlElementCollection = sdocument.Body.GetElementsByTagName(Tagnmae)
        For Each hi As HtmlElement In bluList
            If Not IsNothing(hi) Then
                If hi.OuterHtml.ToLower.IndexOf(Attributesgl.ToLower) > -1 Then
                    Return hi.GetAttribute(AttributesName)
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the InnerText of the first element whose attribute pair matches, or Nothing.
    ''' </summary>
    Public Function GetElementInnerText(ByVal Tagnmae As String, ByVal Attributesgl As String) As String
        Dim sdocument As HtmlDocument = Me.VWebbrowser.Document
        Dim bluList As HtmlElementCollection = sdocument.Body.GetElementsByTagName(Tagnmae)
        Dim default_name As String
        Dim Value As String
        For Each hi As HtmlElement In bluList
            default_name = Attributesgl.Split("=")(0)
            Value = Attributesgl.Split("=")(1)
            If Not IsNothing(hi) AndAlso Not IsNothing(hi.GetAttribute(default_name)) AndAlso hi.GetAttribute(default_name).ToLower = Value.ToLower Then
                Return hi.InnerText
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Unlike the other substring lookups, this OuterHtml search is case-sensitive.
    ''' </summary>
    Public Function GetElementInnerText2(ByVal Tagnmae As String, ByVal Attributesgl As String) As String
        Dim sdocument As HtmlDocument = Me.VWebbrowser.Document
        Dim bluList As HtmlElementCollection = sdocument.Body.GetElementsByTagName(Tagnmae)
        For Each hi As HtmlElement In bluList
            If Not IsNothing(hi) Then
                If hi.OuterHtml.IndexOf(Attributesgl) > -1 Then
                    Return hi.InnerText
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Takes whole seconds and pumps messages so the UI stays responsive. Example: 2 gives ml =
    ''' 2000 and the loop runs 2001 times, each sleeping at least 1 ms, so the real wait is usually
    ''' longer than 2 seconds.
    ''' </summary>
    Public Sub Sleep(ByVal mlinteger As Integer)
        Dim ml As Integer = mlinteger * 1000
        For i As Integer = 0 To ml
            System.Threading.Thread.Sleep(1)
            Application.DoEvents()
        Next
    End Sub
    ''' <summary>
    ''' Polls ReadyState with DoEvents and returns False once yc seconds have elapsed since the
    ''' first check; Timer gives seconds since midnight, so the difference measures elapsed time.
    ''' </summary>
    Public Function IsLoadcomSuccess(Optional ByVal yc As Integer = 10) As Boolean
        Dim start As Double = Microsoft.VisualBasic.DateAndTime.Timer()
CheckReadyState:
        If Me.VWebbrowser.ReadyState <> System.Windows.Forms.WebBrowserReadyState.Complete Then
            Application.DoEvents()
            If Microsoft.VisualBasic.DateAndTime.Timer() - start >= yc Then
                Return False
            End If
            GoTo CheckReadyState
        End If
        Return True
    End Function

    ''' <summary>
    ''' Renders the matched element to the clipboard through an MSHTML control range and reads it
    ''' back as an Image, replacing whatever the clipboard held; returns Nothing when no element
    ''' matches or the clipboard holds no image.
    ''' </summary>
    Public Function GetValidatorcodeImage(ByVal Tagname As String, ByVal Attributesgl As String) As System.Drawing.Image
        Dim sdocument As HtmlDocument = Me.VWebbrowser.Document
        Dim bluList As HtmlElementCollection = sdocument.Body.GetElementsByTagName(Tagname)
        Dim AttributesName As String
        Dim AttributesValue As String
        For Each hi As HtmlElement In bluList
            AttributesName = Attributesgl.Split("=")(0)
            AttributesValue = Attributesgl.Split("=")(1)
            If Not IsNothing(hi) AndAlso Not IsNothing(hi.GetAttribute(Attributesgl)) AndAlso Not IsNothing(hi.GetAttribute(AttributesName)) AndAlso hi.GetAttribute(AttributesName).ToLower = AttributesValue.ToLower Then
                ' The control range must be created from the body and given the element's
                ' underlying DOM node, so the element has to support IHTMLControlElement, as an
                ' img does, or the cast fails.
                Dim bs As mshtml.HTMLBody = Me.VWebbrowser.Document.Body.DomElement
                Dim rang As mshtml.IHTMLControlRange = bs.createControlRange
                Dim controlelement As mshtml.IHTMLControlElement = hi.DomElement
                rang.add(controlelement)
                rang.execCommand("Copy", True)
                Return My.Computer.Clipboard.GetImage
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Downloads the image bytes itself instead of reading the rendered page, and shows them in pb;
    ''' any failure, whether a bad URL, network error or bytes that are not an image, returns False.
    ''' </summary>
    Public Function GetVerificationImage(ByVal pb As PictureBox, ByVal ImageURL As String) As Boolean
        Dim ms As IO.MemoryStream
        Dim url As String = Trim(ImageURL)
        Try
            If Not url.ToLower.StartsWith("http://") AndAlso Not url.ToLower.StartsWith("https://") Then
                url = "http://" & url
            End If
            Dim buf() As Byte
            Using wc As New System.Net.WebClient
                buf = wc.DownloadData(url)
            End Using
            ' The stream is left open because Image.FromStream needs its source stream for as long
            ' as the image is used.
            ms = New IO.MemoryStream(buf)
            pb.Image = System.Drawing.Image.FromStream(ms)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Substring variant of the clipboard capture; matching here is case-sensitive.
    ''' </summary>
    Public Function GetValidatorcodeImage2(ByVal Tagname As String, ByVal Attributesgl As String) As System.Drawing.Image
        Dim sdocument As HtmlDocument = Me.VWebbrowser.Document
        Dim bluList As HtmlElementCollection = sdocument.Body.GetElementsByTagName(Tagname)
        For Each hi As HtmlElement In bluList
            If Not IsNothing(hi) Then
                If hi.OuterHtml.IndexOf(Attributesgl) > -1 Then
                    Dim bs As mshtml.HTMLBody = Me.VWebbrowser.Document.Body.DomElement
                    Dim rang As mshtml.IHTMLControlRange = bs.createControlRange
                    Dim controlelement As mshtml.IHTMLControlElement = hi.DomElement
                    rang.add(controlelement)
                    rang.execCommand("Copy", True)
                    Return My.Computer.Clipboard.GetImage
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Counts the frames and iframes of a document through the MSHTML frames collection; it is
    ''' Shared because it uses only the document it is given.
    ''' </summary>
    Public Shared Function GetFramesCount(ByVal doc As HtmlDocument) As Integer

        Dim domdoc As mshtml.HTMLDocument = CType(doc.DomDocument, mshtml.HTMLDocument)

        Dim frams_Collection As mshtml.IHTMLFramesCollection2 = domdoc.frames

        Return frams_Collection.length
    End Function
    ''' <summary>
    ''' Returns the document inside the frame at frams_index, a zero-based index within the
    ''' GetFramesCount range, as a raw MSHTML document rather than a WinForms HtmlDocument.
    ''' </summary>
    Public Function GetFramsDocument(ByVal doc As HtmlDocument, ByVal frams_index As Integer) As mshtml.HTMLDocument

        Dim domdoc As mshtml.HTMLDocument = CType(doc.DomDocument, mshtml.HTMLDocument)

        Dim frams_Collection As mshtml.FramesCollection = domdoc.frames

        ' Each frame item is a window object, so its document is reached through IHTMLWindow2.
        Dim frams_window2 As mshtml.IHTMLWindow2 = CType(frams_Collection.item(frams_index), mshtml.IHTMLWindow2)

        domdoc = CType(frams_window2.document, mshtml.HTMLDocument)

        Return domdoc

    End Function
End Class
