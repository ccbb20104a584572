' Stand-in for the Windows event log reader (System.Diagnostics.Eventing.Reader), which Mono lacks.
' It has only the members that the import calls. It reads the .evtx file itself (file header,
' 64 KiB chunks, records of binary XML with templates) and keeps the events that the XPath query
' selects, evaluated with System.Xml on each event rendered as XML without namespaces.
Namespace System.Diagnostics.Eventing.Reader

    Public Enum PathType
        LogName = 1
        FilePath = 2
    End Enum

    Public Class EventLogQuery

        Friend ReadOnly Pfad As String
        Friend ReadOnly Abfrage As String

        Public Sub New(ByVal path As String, ByVal pathType As PathType)
            Me.New(path, pathType, Nothing)
        End Sub

        ''' <summary>
        ''' pathType is never read: the path is always opened as a file, so with PathType.LogName a
        ''' channel name such as "Application" is read as a file name, while Windows reads that
        ''' channel by name.
        ''' </summary>
        Public Sub New(ByVal path As String, ByVal pathType As PathType, ByVal query As String)
            Pfad = path
            Abfrage = query
        End Sub

    End Class

    ''' <summary>
    ''' Reads the whole file when it is created; a missing or unreadable file throws here.
    ''' </summary>
    Public Class EventLogReader
        Implements IDisposable

        Private ReadOnly xevents As New List(Of EventRecord)
        Private xnaechstes As Integer = 0

        Public Sub New(ByVal eventQuery As EventLogQuery)
            Dim xdaten() As Byte = IO.File.ReadAllBytes(eventQuery.Pfad)
            If xdaten.Length < 4096 OrElse Text.Encoding.ASCII.GetString(xdaten, 0, 8) <> "ElfFile" & Chr(0) Then
                Throw New IO.InvalidDataException("'" & eventQuery.Pfad & "' ist keine Ereignisprotokolldatei.")
            End If
            Dim xchunks As Integer = BitConverter.ToUInt16(xdaten, 42)
            For c As Integer = 0 To xchunks - 1
                Dim xstart As Integer = 4096 + c * 65536
                If xstart + 65536 > xdaten.Length Then
                    Exit For
                End If
                Dim xchunk(65535) As Byte
                Array.Copy(xdaten, xstart, xchunk, 0, 65536)
                Dim xleser As New BinXml(xchunk)
                Dim xfrei As Integer = BitConverter.ToInt32(xchunk, 48)
                Dim p As Integer = 512
                Do While p + 24 <= xfrei AndAlso BitConverter.ToUInt32(xchunk, p) = &H2A2AUI
                    Dim xevent As New EventRecord(xleser.Fragment(p + 24))
                    If xevent.Passt(eventQuery.Abfrage) Then
                        xevents.Add(xevent)
                    End If
                    p += BitConverter.ToInt32(xchunk, p + 4)
                Loop
            Next
        End Sub

        ''' <summary>
        ''' The next selected event, or Nothing after the last.
        ''' </summary>
        Public Function ReadEvent() As EventRecord
            If xnaechstes >= xevents.Count Then
                Return Nothing
            End If
            xnaechstes += 1
            Return xevents(xnaechstes - 1)
        End Function

        ''' <summary>
        ''' Nothing to release: the file was read whole and closed when the reader was made.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class EventProperty

        Public ReadOnly Property Value As Object

        Friend Sub New(ByVal xwert As Object)
            Value = xwert
        End Sub

    End Class

    Public Class EventRecord

        Private ReadOnly xxml As Xml.XmlDocument
        Private ReadOnly xlevel As Integer

        Public ReadOnly Property Id As Integer
        Public ReadOnly Property MachineName As String
        Public ReadOnly Property LogName As String
        Public ReadOnly Property TimeCreated As DateTime?
        Public ReadOnly Property Properties As New List(Of EventProperty)

        Friend Sub New(ByVal xevent As BinXml.Element)
            xxml = New Xml.XmlDocument
            xxml.AppendChild(xevent.AlsXml(xxml))
            Dim xsystem As BinXml.Element = xevent.Kind("System")
            If Not xsystem Is Nothing Then
                Id = CInt(xsystem.Wert("EventID"))
                xlevel = CInt(xsystem.Wert("Level"))
                LogName = CStr(xsystem.Wert("Channel"))
                MachineName = CStr(xsystem.Wert("Computer"))
                Dim xzeit As BinXml.Element = xsystem.Kind("TimeCreated")
                If Not xzeit Is Nothing AndAlso TypeOf xzeit.Attribut("SystemTime") Is DateTime Then
                    TimeCreated = CDate(xzeit.Attribut("SystemTime")).ToLocalTime()
                End If
            End If
            Dim xdaten As BinXml.Element = xevent.Kind("EventData")
            If xdaten Is Nothing Then
                xdaten = xevent.Kind("UserData")
                If Not xdaten Is Nothing Then
                    xdaten = xdaten.Kind(Nothing)
                End If
            End If
            If Not xdaten Is Nothing Then
                For Each xdatum As Object In xdaten.Kinder
                    If TypeOf xdatum Is BinXml.Element Then
                        Properties.Add(New EventProperty(CType(xdatum, BinXml.Element).Inhalt()))
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' The standard names of levels 1 to 5.
        ''' </summary>
        Public ReadOnly Property LevelDisplayName As String
            Get
                ' These English names do not follow the system language, unlike Windows, where the
                ' level names come from the publisher's metadata and can be localized.
                Select Case xlevel
                    Case 1 : Return "Critical"
                    Case 2 : Return "Error"
                    Case 3 : Return "Warning"
                    Case 4 : Return "Information"
                    Case 5 : Return "Verbose"
                End Select
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Nothing, as on Windows when the publisher's message file is not installed.
        ''' </summary>
        Public Function FormatDescription() As String
            Return Nothing
        End Function

        Friend Function Passt(ByVal xabfrage As String) As Boolean
            If String.IsNullOrEmpty(xabfrage) OrElse xabfrage = "*" Then
                Return True
            End If
            ' Any XPath that System.Xml accepts selects events here, while Windows accepts only a
            ' limited subset of XPath 1.0 in event log queries.
            Return xxml.CreateNavigator().Select(xabfrage).Count > 0
        End Function

    End Class

    ''' <summary>
    ''' Reads binary XML inside one chunk; name and template offsets count from the chunk's start.
    ''' </summary>
    Friend Class BinXml

        Friend Class Element
            Public Name As String
            Public ReadOnly Attribute As New List(Of KeyValuePair(Of String, Object))
            Public ReadOnly Kinder As New List(Of Object)

            ''' <summary>
            ''' The first child element of that name; with Nothing, the first child element.
            ''' </summary>
            Public Function Kind(ByVal xname As String) As Element
                For Each xkind As Object In Kinder
                    If TypeOf xkind Is Element AndAlso (xname Is Nothing OrElse CType(xkind, Element).Name = xname) Then
                        Return xkind
                    End If
                Next
                Return Nothing
            End Function

            Public Function Attribut(ByVal xname As String) As Object
                For Each xattribut In Attribute
                    If xattribut.Key = xname Then
                        Return xattribut.Value
                    End If
                Next
                Return Nothing
            End Function

            Public Function Wert(ByVal xname As String) As Object
                Dim xkind As Element = Kind(xname)
                Return If(xkind Is Nothing, Nothing, xkind.Inhalt())
            End Function

            ''' <summary>
            ''' A single value keeps its type; several parts are joined as text.
            ''' </summary>
            Public Function Inhalt() As Object
                If Kinder.Count = 1 AndAlso Not TypeOf Kinder(0) Is Element Then
                    Return Kinder(0)
                End If
                Dim xtext As String = ""
                For Each xkind As Object In Kinder
                    If Not TypeOf xkind Is Element Then
                        xtext &= AlsText(xkind)
                    End If
                Next
                Return xtext
            End Function

            Public Function AlsXml(ByVal xdoc As Xml.XmlDocument) As Xml.XmlElement
                Dim xelement As Xml.XmlElement = xdoc.CreateElement(Name)
                For Each xattribut In Attribute
                    If xattribut.Key <> "xmlns" Then
                        xelement.SetAttribute(xattribut.Key, AlsText(xattribut.Value))
                    End If
                Next
                For Each xkind In Kinder
                    If TypeOf xkind Is Element Then
                        xelement.AppendChild(CType(xkind, Element).AlsXml(xdoc))
                    Else
                        xelement.AppendChild(xdoc.CreateTextNode(AlsText(xkind)))
                    End If
                Next
                Return xelement
            End Function
        End Class

        Friend Shared Function AlsText(ByVal xwert As Object) As String
            If TypeOf xwert Is DateTime Then
                Return CDate(xwert).ToString("yyyy-MM-dd'T'HH:mm:ss.fffffff'Z'")
            ElseIf TypeOf xwert Is Byte() Then
                Return BitConverter.ToString(CType(xwert, Byte())).Replace("-", "")
            ElseIf TypeOf xwert Is Guid Then
                Return CType(xwert, Guid).ToString("B").ToUpperInvariant()
            End If
            Return Convert.ToString(xwert, Globalization.CultureInfo.InvariantCulture)
        End Function

        Private ReadOnly b() As Byte

        Public Sub New(ByVal xchunk() As Byte)
            b = xchunk
        End Sub

        ''' <summary>
        ''' A fragment: header, then a template instance or an element, then the end token.
        ''' </summary>
        Public Function Fragment(ByVal p As Integer) As Element
            If b(p) = &HF Then
                p += 4
            End If
            If b(p) = &HC Then
                Return Vorlage(p)
            End If
            Return Knoten(p, Nothing)
        End Function

        Private Function Vorlage(ByRef p As Integer) As Element
            Dim xdefinition As Integer = BitConverter.ToInt32(b, p + 6)
            p += 10
            Dim xgroesse As Integer = BitConverter.ToInt32(b, xdefinition + 20)
            If xdefinition = p Then
                p += 24 + xgroesse
            End If
            Dim xanzahl As Integer = BitConverter.ToInt32(b, p)
            p += 4
            Dim xwerte(xanzahl - 1) As Object
            Dim xwert As Integer = p + 4 * xanzahl
            For i As Integer = 0 To xanzahl - 1
                Dim xlaenge As Integer = BitConverter.ToUInt16(b, p + 4 * i)
                xwerte(i) = Wert(b(p + 4 * i + 2), xwert, xlaenge)
                xwert += xlaenge
            Next
            p = xwert
            Dim xrumpf As Integer = xdefinition + 24
            Return Fragment(xrumpf, xwerte)
        End Function

        Private Function Fragment(ByVal p As Integer, ByVal xwerte() As Object) As Element
            If b(p) = &HF Then
                p += 4
            End If
            Return Knoten(p, xwerte)
        End Function

        Private Function Name(ByRef p As Integer) As String
            Dim xoffset As Integer = BitConverter.ToInt32(b, p)
            p += 4
            Dim xlaenge As Integer = BitConverter.ToUInt16(b, xoffset + 6)
            If xoffset = p Then
                p += 10 + 2 * xlaenge
            End If
            Return Text.Encoding.Unicode.GetString(b, xoffset + 8, 2 * xlaenge)
        End Function

        ''' <summary>
        ''' An element from its open token on; Nothing when an optional substitution without value
        ''' was its only content.
        ''' </summary>
        Private Function Knoten(ByRef p As Integer, ByVal xwerte() As Object) As Element
            Dim xelement As New Element
            Dim xtoken As Byte = b(p)
            If (xtoken And &HF) <> 1 Then
                Throw New IO.InvalidDataException("Unerwartetes BinXML-Token " & Hex(xtoken) & " an " & p & ".")
            End If
            p += 7
            xelement.Name = Name(p)
            If (xtoken And &H40) <> 0 Then
                Dim xende As Integer = p + 4 + BitConverter.ToInt32(b, p)
                p += 4
                Do While p < xende
                    p += 1
                    Dim xattribut As String = Name(p)
                    Dim xleer As Boolean = False
                    Dim xinhalt As Object = Wert_Token(p, xwerte, xleer)
                    If Not xleer Then
                        xelement.Attribute.Add(New KeyValuePair(Of String, Object)(xattribut, xinhalt))
                    End If
                Loop
            End If
            If b(p) = &H3 Then
                p += 1
                Return xelement
            End If
            p += 1
            Dim xweggelassen As Boolean = False
            Do
                Select Case b(p) And &HF
                    Case &H4
                        p += 1
                        Exit Do
                    Case &H1
                        Dim xkind As Element = Knoten(p, xwerte)
                        If Not xkind Is Nothing Then
                            xelement.Kinder.Add(xkind)
                        End If
                    Case Else
                        Dim xleer As Boolean = False
                        Dim xinhalt As Object = Wert_Token(p, xwerte, xleer)
                        If xleer Then
                            xweggelassen = True
                        Else
                            xelement.Kinder.Add(xinhalt)
                        End If
                End Select
            Loop
            If xweggelassen And xelement.Kinder.Count = 0 Then
                Return Nothing
            End If
            Return xelement
        End Function

        ''' <summary>
        ''' A text or substitution token; xleer is set for an optional substitution without value.
        ''' </summary>
        Private Function Wert_Token(ByRef p As Integer, ByVal xwerte() As Object, ByRef xleer As Boolean) As Object
            Select Case b(p) And &HF
                Case &H5
                    Dim xlaenge As Integer = BitConverter.ToUInt16(b, p + 2)
                    p += 4 + 2 * xlaenge
                    Return Text.Encoding.Unicode.GetString(b, p - 2 * xlaenge, 2 * xlaenge)
                Case &HD, &HE
                    Dim xoptional As Boolean = (b(p) And &HF) = &HE
                    Dim xinhalt As Object = xwerte(BitConverter.ToUInt16(b, p + 1))
                    p += 4
                    xleer = xoptional And xinhalt Is Nothing
                    Return xinhalt
            End Select
            Throw New IO.InvalidDataException("Unerwartetes BinXML-Token " & Hex(b(p)) & " an " & p & ".")
        End Function

        ''' <summary>
        ''' A substitution value with its own type; an empty value gives Nothing.
        ''' </summary>
        Private Function Wert(ByVal xtyp As Byte, ByVal p As Integer, ByVal xlaenge As Integer) As Object
            If xlaenge = 0 Or xtyp = 0 Then
                Return Nothing
            End If
            Select Case xtyp
                Case &H1 : Return Text.Encoding.Unicode.GetString(b, p, xlaenge).TrimEnd(Chr(0))
                Case &H2 : Return Text.Encoding.Default.GetString(b, p, xlaenge).TrimEnd(Chr(0))
                Case &H3 : Return CSByte(If(b(p) > 127, CInt(b(p)) - 256, CInt(b(p))))
                Case &H4 : Return b(p)
                Case &H5 : Return BitConverter.ToInt16(b, p)
                Case &H6 : Return BitConverter.ToUInt16(b, p)
                Case &H7 : Return BitConverter.ToInt32(b, p)
                Case &H8, &H14 : Return BitConverter.ToUInt32(b, p)
                Case &H9 : Return BitConverter.ToInt64(b, p)
                Case &HA, &H15 : Return BitConverter.ToUInt64(b, p)
                Case &HB : Return BitConverter.ToSingle(b, p)
                Case &HC : Return BitConverter.ToDouble(b, p)
                Case &HD : Return BitConverter.ToUInt32(b, p) <> 0
                Case &HF
                    Dim xguid(15) As Byte
                    Array.Copy(b, p, xguid, 0, 16)
                    Return New Guid(xguid)
                Case &H11 : Return DateTime.FromFileTimeUtc(BitConverter.ToInt64(b, p))
                Case &H12
                    Return New DateTime(BitConverter.ToUInt16(b, p), BitConverter.ToUInt16(b, p + 2), BitConverter.ToUInt16(b, p + 6),
                                        BitConverter.ToUInt16(b, p + 8), BitConverter.ToUInt16(b, p + 10), BitConverter.ToUInt16(b, p + 12),
                                        BitConverter.ToUInt16(b, p + 14), DateTimeKind.Utc)
                Case &H13 : Return New Security.Principal.SecurityIdentifier(b, p)
                Case &H21 : Return Fragment(p)
            End Select
            Dim xbytes(xlaenge - 1) As Byte
            Array.Copy(b, p, xbytes, 0, xlaenge)
            Return xbytes
        End Function

    End Class

End Namespace
