Imports System.IO
Imports System.Xml
Imports System.Net


Module Module1

    ''' <summary>
    ''' Settings file path beside the executable; every sGetINI and writeINI call in this module
    ''' reads or writes this one file.
    ''' </summary>
    Public iniPath As String = Application.StartupPath & "\autwebup.ini"
    Public isShareware As Boolean = True
    Public RegisteredTo As String = "Jane Sample"
    ''' <summary>
    ''' Set only in Main, when any command-line argument equals -autoupdate in any letter case,
    ''' before the form starts.
    ''' </summary>
    Public AutoStartUpdate As Boolean

    ''' <summary>
    ''' Shared inputs for AddHTMLCode: HTMLFile is the page it rewrites, SearchStr is the opening
    ''' marker text it looks for, and NewStr is the content placed between that marker and its
    ''' closing tag.
    ''' </summary>
    Public SearchFolder, SearchStr, NewStr, HTMLFile As String
    ''' <summary>
    ''' Highest number of feed items ConvertXML emits; a zero value is turned into 100 there and
    ''' stays 100 for later calls.
    ''' </summary>
    Public LinkCount As Integer
    Public UpdatingHTML As Boolean
    ''' <summary>
    ''' Feed address that GetWebText reads directly and also passes to ConvertXML, which opens it
    ''' again with its own reader.
    ''' </summary>
    Public BASEURL As String = "http://www.microsite.reuters.com/rss/topNews"
    Public RSSFile As String

    ''' <summary>
    ''' Its string form names the settings section used for the Bullets and ExtraLine lookups in
    ''' ConvertXML.
    ''' </summary>
    Public URLNumberOption As Integer
    ''' <summary>
    ''' Switches for ConvertXML output: item descriptions, publish dates, and the html/head/body
    ''' wrapper that carries the channel title and description.
    ''' </summary>
    Public IncludeDesc, IncludeDate, AddHeadders As Boolean

    ''' <summary>
    ''' UpdateINI runs before the form exists, so the form sees every numbered section with an
    ''' Active key; Application.Run then blocks until the form closes.
    ''' </summary>
    Sub Main(ByVal cmdArgs() As String)
        Dim i As Integer
        '<***Leave these calls for updating any older INI files when upgrading to a
        '   newer version of the program. Will make needed additions to current autwebup.ini file
        UpdateINI()

        If cmdArgs.Length > 0 Then
            For i = 0 To UBound(cmdArgs)
                If cmdArgs(i).ToLower = "-autoupdate" Then AutoStartUpdate = True
            Next
        End If
        Application.Run(New Form1)

    End Sub

    ''' <summary>
    ''' The result comes in two steps: the raw feed is read into RSSFile, then ConvertXML builds the
    ''' HTML. Failures in either step are appended to Error.log instead of being thrown. If every
    ''' conversion attempt returns empty text, the result is "No Information" plus a line break.
    ''' </summary>
    Public Function GetWebText()
        Dim tmpXGetAgain As String
        Dim GotIt As Integer
        Dim myReader As StreamReader
        Dim myResponse As WebResponse
        Dim myRequest As WebRequest
        Try
            myRequest = WebRequest.Create(BASEURL)
            myResponse = myRequest.GetResponse
            myReader = New System.IO.StreamReader(myResponse.GetResponseStream)
            RSSFile = myReader.ReadToEnd
            myReader.Close()
        Catch ex As Exception
            Dim writer As New StreamWriter(Application.StartupPath & "\Error.log", True)
            writer.WriteLine(ex.Message & vbCrLf & "Occured in 'Module1' subroutine 'GetWebText' set on " & Now.ToString & vbCrLf & vbCrLf)
            writer.Close()
        End Try
        GotIt = 0
        Try
            ' ConvertXML is called again until it returns non-empty text or has run nine times.
            ' For example, if the first two calls give "" and the third gives markup, GotIt ends
            ' at 3 and the markup is returned.
            Do
                tmpXGetAgain = ConvertXML(BASEURL)
                GotIt = GotIt + 1
            Loop While tmpXGetAgain = "" And GotIt < 9
            If tmpXGetAgain = "" Then tmpXGetAgain = "No Information" & vbCrLf
            ' Cleanup sits inside this Try, so an error while closing is logged under the
            ' XML-conversion message and whatever tmpXGetAgain holds is still returned.
            myResponse.Close()
            myRequest = Nothing
            myResponse = Nothing
            myReader = Nothing
        Catch ex As Exception
            Dim writer As New StreamWriter(Application.StartupPath & "\Error.log", True)
            writer.WriteLine(ex.Message & vbCrLf & "Occured in 'Module1' subroutine 'GetWebText' while converting XML" & vbCrLf & "Error was set on " & Now.ToString & vbCrLf & vbCrLf)
            writer.WriteLine("  ")
            writer.Close()
        End Try
        Return tmpXGetAgain
    End Function

    ''' <summary>
    ''' True while the reader is inside an item. It is reset at the start of each ConvertXML call.
    ''' While it is false, channel-level title and description elements can be taken for the page
    ''' header.
    ''' </summary>
    Dim InElement As Boolean
    ''' <summary>
    ''' The feed is streamed node by node and HTML text is built. When an "item" node is reached, an
    ''' inner loop gathers that item's title, description, link and pubDate. The item is rendered,
    ''' its fields are cleared, and the count is checked against LinkCount. IEOnly switches the
    ''' bullet style from the &amp;#149; entity to a ul/li list. Read errors are logged, and the
    ''' closing tags are still added afterward.
    ''' </summary>
    Private Function ConvertXML(ByVal feedUrl As String, Optional ByVal IEOnly As Boolean = False)
        Dim itemCount As Integer
        Dim txt, AllItems, DateStr, Link, Title As String
        Dim gotTitle, gotDesc, gotChannel As Boolean

        Dim xR As New XmlTextReader(feedUrl)
        ' A feed with a DOCTYPE is read without processing its DTD.
        xR.DtdProcessing = DtdProcessing.Ignore
        InElement = False
        AllItems = ""
        If AddHeadders = True Then AllItems = "<html>" & vbCrLf & "<head>" & vbCrLf & "<meta http-equiv=" & Chr(34) & "content-type" & Chr(34) & " content=" & Chr(34) & "text/html; charset=UTF-8" & Chr(34) & " > " & vbCrLf
        If LinkCount = 0 Then LinkCount = 100
        Try
            Do While xR.Read
                If AddHeadders = True Then
                    If Not InElement Then
                        ' Before any item is reached, only the first title and the first
                        ' description are used, through the gotChannel and gotDesc flags. The
                        ' extra Read moves onto the text node whose Value holds the content.
                        If xR.Name = "title" And Not gotChannel Then
                            xR.Read()
                            gotChannel = True
                            AllItems = AllItems & "<title>" & WebUtility.HtmlEncode(xR.Value) & "</title>" & vbCrLf & "</head>" & vbCrLf & "<body>" & vbCrLf
                        End If
                        If xR.Name = "description" And Not gotDesc Then
                            xR.Read()
                            gotDesc = True
                            AllItems = AllItems & "<h2><p align=" & Chr(34) & "center" & Chr(34) & ">" & WebUtility.HtmlEncode(xR.Value) & "</p></h2>" & vbCrLf
                        End If
                    End If
                End If
                If xR.Name = "item" Then
                    If Not gotTitle Then
                        If IEOnly Then
                            AllItems &= vbCrLf & "<ul>" & vbCrLf
                        End If
                        gotTitle = True
                    End If
                    InElement = True
                End If
                If InElement Then
                    ' The nodes of one item are read until the reader reaches a node named "item"
                    ' again, which is that item's end tag. Each field keeps the first value found,
                    ' because a Nothing or empty string compares equal to "" in VB and later
                    ' elements with the same name are skipped.
                    Do
                        xR.Read()
                        Select Case xR.Name
                            Case "title"
                                If Title = "" Then
                                    xR.Read()
                                    Title = xR.Value
                                End If

                            Case "description"
                                If txt = "" Then
                                    xR.Read()
                                    txt = xR.Value
                                End If

                            Case "link"
                                If Link = "" Then
                                    xR.Read()
                                    Link = xR.Value
                                End If

                            Case "pubDate"
                                If DateStr = "" Then
                                    xR.Read()
                                    DateStr = xR.Value
                                End If
                        End Select
                        If xR.Name = "item" Then InElement = False
                    Loop While InElement
                    itemCount = itemCount + 1
                    ' Read once per item from this feed's section, with a default of True. The
                    ' returned string is converted to Boolean, so a stored value that is not a
                    ' Boolean string throws, and parsing stops through the Catch below.
                    If ReadINI.sGetINI(iniPath, CStr(URLNumberOption), "Bullets", True) Then
                        If Not IEOnly Then AllItems = AllItems & "&#149;&nbsp;" Else AllItems = AllItems & "<li>"
                    End If
                    ' Only absolute http or https links become anchors; otherwise only the encoded
                    ' title is written. Every value taken from the feed is HTML-encoded before it
                    ' is inserted.
                    If Link <> "" AndAlso IsWebLink(Link) Then
                        AllItems = AllItems & "<a target=" & Chr(34) & "_blank" & Chr(34) & " href=" & Chr(34) & WebUtility.HtmlEncode(Link) & Chr(34) & ">" & WebUtility.HtmlEncode(Title) & "</a>"
                    Else
                        AllItems = AllItems & WebUtility.HtmlEncode(Title)
                    End If
                    If IncludeDate = True Then AllItems = AllItems & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & WebUtility.HtmlEncode(DateStr)
                    If IncludeDesc = True Then AllItems = AllItems & "<br>" & vbCrLf & WebUtility.HtmlEncode(txt)
                    If ReadINI.sGetINI(iniPath, CStr(URLNumberOption), "ExtraLine", True) Then AllItems = AllItems & "<br>"
                    If IEOnly Then
                        If ReadINI.sGetINI(iniPath, CStr(URLNumberOption), "Bullets", True) Then
                            AllItems = AllItems & "</li>"
                        End If
                    End If
                    AllItems = AllItems & "<br>" & vbCrLf
                    txt = ""
                    Link = ""
                    Title = ""
                    DateStr = ""
                End If
                ' itemCount rises only when an item is finished, so with LinkCount 3 the loop
                ' exits right after the third item is written.
                If LinkCount = itemCount Then Exit Do
            Loop
        Catch ex As Exception
            Dim writer As New StreamWriter(Application.StartupPath & "\Error.log", True)
            writer.WriteLine(ex.Message & vbCrLf & "Occured in 'Module1' subroutine 'GetWebText' set on " & Now.ToString & vbCrLf & vbCrLf)
            writer.Close()
        End Try
        ' These are appended after the Catch, so a parse error still leaves the list and the
        ' document closed.
        If IEOnly Then AllItems = AllItems & "</ul>" & vbCrLf
        If AddHeadders = True Then AllItems = AllItems & "</body></html>" & vbCrLf
        xR.Close()
        xR = Nothing
        Return AllItems
    End Function

    Private Function IsWebLink(ByVal value As String) As Boolean
        Dim target As Uri = Nothing
        If Not Uri.TryCreate(value.Trim(), UriKind.Absolute, target) Then Return False
        Return target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps
    End Function

    ''' <summary>
    ''' HTMLFile is rebuilt line by line into ExtraString. A line containing SearchStr is replaced
    ''' by SearchStr, NewStr and the matching closing line, and the old lines between them are
    ''' dropped. A "&lt;lastupdatetime&gt;" block gets a fresh timestamp heading. The file is
    ''' overwritten only when SearchStr was found.
    ''' </summary>
    Public Function AddHTMLCode(ByVal StringLength As Integer) As Boolean
        Dim NeedsUpdate As Boolean = False
        Dim FileText, CheckLine As String
        Dim NextString, ExtraString As String
        Dim HaveFound As Boolean = False
        Dim myReader As StreamReader
        ExtraString = ""
        HaveFound = False
        myReader = File.OpenText(HTMLFile)
        NextString = myReader.ReadLine
        Do While NextString IsNot Nothing
            Dim FindString As Integer = NextString.IndexOf(SearchStr, 0)
            If FindString > -1 Then
                Try
                    HaveFound = True
                    ' The closing marker is made by inserting "/" after the first character, so
                    ' "<news>" gives "</news>". It must match a whole line exactly.
                    CheckLine = SearchStr.Insert(1, "/")
                    Do
                        FileText = myReader.ReadLine
                        ' Peek returns -1 once nothing is left to read. The closing line must
                        ' therefore be followed by at least one more line; otherwise the method
                        ' returns False and leaves the file untouched.
                        If myReader.Peek = -1 Then myReader.Close() : Return False
                    Loop Until FileText = CheckLine
                    ExtraString = ExtraString + SearchStr & vbCrLf
                    NextString = NewStr
                    NeedsUpdate = True
                Catch ex As Exception
                    '<Open Error.Log and write errot info there instead of the msgbox.
                    Dim writer As New StreamWriter(Application.StartupPath & "\Error.log", True)
                    writer.WriteLine(ex.Message & vbCrLf & "Occured in 'Module1' subroutine 'GetWebText' set on " & Now.ToString & vbCrLf & vbCrLf)
                    writer.Close()
                End Try
            End If
            If NeedsUpdate Then
                ExtraString = ExtraString + NextString
                ExtraString = ExtraString + CheckLine & vbCrLf
                NeedsUpdate = False
            Else
                ExtraString = ExtraString + NextString & vbCrLf
            End If
            NextString = myReader.ReadLine
            ' At end of file NextString is Nothing and this test is false, so the outer loop ends
            ' normally.
            If LCase(NextString) = "<lastupdatetime>" Then
                Try
                    Do
                        FileText = myReader.ReadLine
                        If myReader.Peek = -1 Then myReader.Close() : Return False
                    Loop Until FileText = "</lastupdatetime>"
                    ' The lines between the markers are dropped and replaced by one h4 heading
                    ' that holds the current local time.
                    ExtraString = ExtraString & "<lastupdatetime>" & vbCrLf & "<h4>Last Updated " & Now.ToString & " EST</h4>" & vbCrLf & "</lastupdatetime>" & vbCrLf
                    NextString = myReader.ReadLine
                Catch ex As Exception
                    'Open Error.Log and write errot info there instead of the msgbox.
                    Dim writer As New StreamWriter(Application.StartupPath & "\Error.log", True)
                    writer.WriteLine(ex.Message & vbCrLf & "Occured in 'Module1' subroutine 'GetWebText' set on " & Now.ToString & vbCrLf & vbCrLf)
                    writer.Close()
                End Try
            End If
        Loop
        myReader.Close()
        ' If SearchStr never matched, the file is left as it was, even if the timestamp block was
        ' found. True is returned in both cases.
        If ExtraString <> "" Then
            If HaveFound Then
                Try
                    Dim writer As New System.IO.StreamWriter(HTMLFile)
                    writer.Write(ExtraString)
                    writer.Close()
                    writer = Nothing
                Catch ex As Exception
                    'Open Error.Log and write errot info there instead of the msgbox.
                    Dim writer As New StreamWriter(Application.StartupPath & "\Error.log", True)
                    writer.WriteLine(ex.Message & vbCrLf & "Occured in 'Module1' subroutine 'GetWebText' set on " & Now.ToString & vbCrLf & vbCrLf)
                    writer.Close()
                End Try
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Sections are numbered 1 to the Settings/Number value. Each one without an Active key gets
    ''' Active=True, and existing values are kept. Str adds a leading space for the sign, so Str(1)
    ''' is " 1".
    ''' </summary>
    Private Function UpdateINI()
        Dim AppNumber As Integer = CInt(ReadINI.sGetINI(iniPath, "Settings", "Number", "0"))
        Dim i As Integer
        For i = 1 To AppNumber
            If ReadINI.sGetINI(iniPath, Str(i), "Active", "NotAvailable") = "NotAvailable" Then
                ReadINI.writeINI(iniPath, Str(i), "Active", "True")
            End If
        Next
    End Function

End Module
''' <summary>
''' Thin wrapper over the ANSI Win32 profile-string functions in kernel32.
''' </summary>
Public Class ReadINI

    Declare Ansi Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" _
    (ByVal lpApplicationName As String, _
    ByVal lpKeyName As String, _
    ByVal lpDefault As String, _
    ByVal lpReturnedString As String, _
    ByVal nSize As Integer, _
    ByVal lpFileName As String) As Integer

    Declare Ansi Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" _
    (ByVal lpApplicationName As String, _
    ByVal lpKeyName As String, _
    ByVal lpString As String, _
    ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' The API fills a 255-character buffer and returns the number of characters copied, not
    ''' counting the terminating null. Substring cuts off the space padding, so a stored "True"
    ''' gives nLength 4 and returns "True". A missing key returns sDefault instead.
    ''' </summary>
    Public Shared Function sGetINI(ByVal sINIFile As String, _
                        ByVal sSection As String, _
                        ByVal sKey As String, _
                        ByVal sDefault As String) As String

        Dim sTemp As String = Space(255)
        Dim nLength As Integer = GetPrivateProfileString(sSection, sKey, _
                            sDefault, sTemp, 255, sINIFile)
        Return sTemp.Substring(0, nLength)

    End Function
    Public Shared Sub writeINI(ByVal sINIFile As String, _
                        ByVal sSection As String, _
                        ByVal sKey As String, _
                        ByVal sValue As String)
        ' A line break would split the entry across lines in the file. With ANSI marshalling the
        ' native string ends at the first null, so "a" & vbCrLf & "b" is stored as "a".
        sValue = sValue.Replace(vbCr, vbNullChar) 'replace Cr with null
        sValue = sValue.Replace(vbLf, vbNullChar) 'replace Lf with null
        WritePrivateProfileString(sSection, sKey, sValue, sINIFile)
    End Sub
End Class
