' Stand-in for the outside RTF template library DLLRTF1 (class DLLRTF1.RtfTagProducer), which
' can't be had. Written from its callers only (frmStampe.Tag, .TabellaMultipla, .RigheECaselle,
' frmStampePDA; see shared/notes/rtf.md §1): it fills the ##-tags ("#TABLE/FIELD#") of an RTF
' template, repeats the rows of dynamic tables, drops unused tables and embeds pictures.
Option Strict Off
Option Infer On

Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Global.DLLRTF1

    ''' <summary>
    ''' Fills an RTF template in memory. A tag is the raw text from its opening # to its closing #,
    ''' both included. A table is a run of \trowd … \row rows with only white space between
    ''' them; its rows are the row types, numbered from 1.
    ''' </summary>
    <ProgId("DLLRTF1.RtfTagProducer")>
    Public Class RtfTagProducer

        ' One tag: names, digits and _ $ . : = > / - or an escaped backslash, in fields
        ' separated by # or /. No spaces, braces or single backslashes, so "#…#\cell" ends at
        ' the #.
        Private Const CarTag As String = "(?:[A-Za-z0-9_$.:=>/\-]|\\\\)+"
        Private Shared ReadOnly RegTag As New Regex("#" & CarTag & "(?:#" & CarTag & ")*#")
        Private Shared ReadOnly RegRiga As New Regex("\\(trowd|row)(?![A-Za-z])")

        ' The document, read whole by NuovoFileXML and written by ChiudiFile.
        Private Testo As String = Nothing
        Private FileUscita As String = ""
        ' The tags found by TrovaTagsCancellettoCancelletto, in document order.
        Private ElencoTag As New List(Of String)

        ' The open dynamic table: its tag, its row types, the rows saved so far, the current row.
        Private TagTabella As String = Nothing
        Private RigheModello As List(Of String) = Nothing
        Private RigheUscita As List(Of String) = Nothing
        Private RigaCorrente As Integer = 0
        Private RigaLavoro As String = Nothing

        ' The fixed table opened by ApriTabellaFissa: where it starts in Testo.
        Private InizioTabFissa As Integer = -1

        Public Sub New()
        End Sub

#Region "File"

        ''' <summary>
        ''' Reads the template whole and closes it (template and output may be the same file).
        ''' False when the file is missing or is not RTF.
        ''' </summary>
        Public Function NuovoFileXML(ByVal FileModello As String, ByVal FileRTF As String) As Boolean
            ChiudiTabella()
            InizioTabFissa = -1
            ElencoTag.Clear()
            Testo = Nothing
            Try
                Dim p As String = Percorso(FileModello)
                If p = "" OrElse Not File.Exists(p) Then Return False
                ' Latin-1 keeps every byte as one character; ChiudiFile writes it back as \'hh.
                Dim s As String = Encoding.GetEncoding(28591).GetString(File.ReadAllBytes(p))
                If Not s.StartsWith("{\rtf") Then Return False
                Testo = s
                FileUscita = FileRTF
                Return True
            Catch
                Testo = Nothing
                Return False
            End Try
        End Function

        ''' <summary>Writes the document to the output file when Salva is True, then closes it.</summary>
        Public Sub ChiudiFile(ByVal Salva As Boolean)
            ChiudiTabella()
            InizioTabFissa = -1
            If Salva AndAlso Testo IsNot Nothing Then
                File.WriteAllBytes(Percorso(FileUscita), Encoding.ASCII.GetBytes(TestoAscii(Testo)))
            End If
            Testo = Nothing
            ElencoTag.Clear()
        End Sub

#End Region

#Region "Tag del documento"

        ''' <summary>
        ''' Lists the tags of the document in order and returns their number. Tags inside the rows
        ''' of a dynamic table are left out; the table's own tag is listed.
        ''' </summary>
        Public Function TrovaTagsCancellettoCancelletto() As Long
            ElencoTag.Clear()
            If Testo Is Nothing Then Return 0
            Dim zone = ZoneDinamiche(Testo)
            For Each m As Match In RegTag.Matches(Testo)
                If Not InZona(zone, m.Index) OrElse TipoTabella(m.Value) = "D" Then ElencoTag.Add(m.Value)
            Next
            Return ElencoTag.Count
        End Function

        ''' <summary>Tag number I (from 1) of the list made by TrovaTagsCancellettoCancelletto.</summary>
        Public Function TagCancellettoCancelletto(ByVal I As Long) As String
            If I < 1 OrElse I > ElencoTag.Count Then Return ""
            Return ElencoTag(CInt(I) - 1)
        End Function

        ''' <summary>
        ''' Puts Valore (already RTF text) in place of the tag, outside dynamic tables.
        ''' </summary>
        Public Sub SostituisciStrTag(ByVal Tag As String, ByVal Valore As String)
            If Testo Is Nothing OrElse String.IsNullOrEmpty(Tag) Then Exit Sub
            Testo = Sostituisci(Testo, Tag, TestoRtf(Valore), ZoneDinamiche(Testo))
        End Sub

        ''' <summary>
        ''' Returns Stringa followed by a hidden index entry (XE field) for Voce; "" stays "".
        ''' </summary>
        Public Function FormattaComeVoceIndice(ByVal Stringa As String, ByVal Voce As String) As String
            If String.IsNullOrEmpty(Stringa) Then Return ""
            Return Stringa & "{\v {\field{\*\fldinst { XE """ & Voce & """ }}{\fldrslt }}}"
        End Function

#End Region

#Region "Tabelle dinamiche"

        ''' <summary>
        ''' Opens the table of the tag (the table holding it, or else the first table after it)
        ''' and returns its number of rows; 0 when the tag or the table is not found.
        ''' </summary>
        Public Function ApriTabellaTag(ByVal Tag As String) As Long
            ChiudiTabella()
            Dim tab = TrovaTabellaTag(Tag)
            If tab Is Nothing Then Return 0
            TagTabella = Tag
            RigheModello = New List(Of String)
            For Each r As Integer() In tab.Righe
                RigheModello.Add(Testo.Substring(r(0), r(1) - r(0)))
            Next
            RigheUscita = New List(Of String)
            Return RigheModello.Count
        End Function

        ''' <summary>Makes row type N current, with a fresh copy of it; out of range, no row.</summary>
        Public Sub TipoRigaTabellaCorrente(ByVal N As Long)
            If RigheModello IsNot Nothing AndAlso N >= 1 AndAlso N <= RigheModello.Count Then
                RigaCorrente = CInt(N)
                RigaLavoro = RigheModello(RigaCorrente - 1)
            Else
                RigaCorrente = 0
                RigaLavoro = Nothing
            End If
        End Sub

        ''' <summary>Number of tags of the current row type (as in the template), 0 with no row.</summary>
        Public Function NumeroTagsCancCancRigaCorrenteTabella() As Long
            Return TagsRigaModello().Count
        End Function

        ''' <summary>Tag K (from 1) of the current row type, as in the template.</summary>
        Public Function TagCancCancRigaCorrenteTabella(ByVal K As Long) As String
            Dim tags = TagsRigaModello()
            If K < 1 OrElse K > tags.Count Then Return ""
            Return tags(CInt(K) - 1)
        End Function

        ''' <summary>Puts Valore (already RTF text) in place of the tag in the current row.</summary>
        Public Sub SostituisciStrTagRigaCorrenteTabella(ByVal Tag As String, ByVal Valore As String)
            If RigaCorrente = 0 OrElse String.IsNullOrEmpty(Tag) Then Exit Sub
            RigaLavoro = Sostituisci(RigaLavoro, Tag, TestoRtf(Valore), Nothing)
        End Sub

        ''' <summary>Appends the current row to the table and starts a fresh copy of its type.</summary>
        Public Sub SalvaRigaTabellaCorrente()
            If RigaCorrente = 0 Then Exit Sub
            RigheUscita.Add(RigaLavoro)
            RigaLavoro = RigheModello(RigaCorrente - 1)
        End Sub

        ''' <summary>Puts the saved rows in place of the template table, drops its tag and closes it.</summary>
        Public Sub SalvaTabellaCorrente()
            If TagTabella Is Nothing Then Exit Sub
            Dim nuova As String = Sostituisci(String.Join(vbCrLf, RigheUscita.ToArray()), TagTabella, "", Nothing)
            SostituisciTabella(nuova)
            ChiudiTabella()
        End Sub

        ''' <summary>Drops the template table and its tag, and closes it.</summary>
        Public Sub EliminaChiudiTabella()
            If TagTabella Is Nothing Then Exit Sub
            SostituisciTabella("")
            ChiudiTabella()
        End Sub

#End Region

#Region "Tabelle fisse"

        ''' <summary>
        ''' Opens the fixed table of the tag and takes the tag out; its other tags are filled as
        ''' document tags.
        ''' </summary>
        Public Sub ApriTabellaFissa(ByVal Tag As String)
            InizioTabFissa = -1
            If Testo Is Nothing OrElse String.IsNullOrEmpty(Tag) Then Exit Sub
            Dim pos As Integer = PosizioneTag(Testo, Tag)
            If pos < 0 Then Exit Sub
            Dim tab = TabellaA(TrovaTabelle(Testo), pos)
            Testo = Testo.Remove(pos, Tag.Length)
            If tab IsNot Nothing Then
                InizioTabFissa = If(tab.Inizio > pos, tab.Inizio - Tag.Length, tab.Inizio)
            End If
        End Sub

        ''' <summary>Number of tags in the fixed table opened last.</summary>
        Public Function NumeroTagsTabellaFissa() As Long
            Dim tab = TabellaFissa()
            If tab Is Nothing Then Return 0
            Dim n As Long = 0
            For Each m As Match In RegTag.Matches(Testo.Substring(tab.Inizio, tab.Fine - tab.Inizio))
                n += 1
            Next
            Return n
        End Function

#End Region

#Region "Immagini"

        ' The picture is taken from the Clipboard; with no picture there, nothing is done.

        ''' <summary>Puts the Clipboard picture (W x H twips) in place of the tag in the current row.</summary>
        Public Sub SostituisciTagRigaCorrente_Metafile_ClipB(ByVal Tag As String, ByVal W As Long, ByVal H As Long)
            If RigaCorrente = 0 OrElse String.IsNullOrEmpty(Tag) Then Exit Sub
            Dim pict As String = ImmagineAppunti(W, H)
            If pict Is Nothing Then Exit Sub
            RigaLavoro = Sostituisci(RigaLavoro, Tag, pict, Nothing)
        End Sub

        ''' <summary>Puts the Clipboard picture in place of the tag in the fixed table opened last.</summary>
        Public Sub SostituisciTagTabFissa_Metafile_ClipB(ByVal Tag As String, ByVal W As Long, ByVal H As Long)
            If String.IsNullOrEmpty(Tag) Then Exit Sub
            Dim tab = TabellaFissa()
            If tab Is Nothing Then Exit Sub
            Dim pict As String = ImmagineAppunti(W, H)
            If pict Is Nothing Then Exit Sub
            Dim parte As String = Testo.Substring(tab.Inizio, tab.Fine - tab.Inizio)
            Testo = Testo.Substring(0, tab.Inizio) & Sostituisci(parte, Tag, pict, Nothing) & Testo.Substring(tab.Fine)
        End Sub

        ''' <summary>Puts the Clipboard picture in place of the tag in the document, outside dynamic tables.</summary>
        Public Sub SostituisciTag_Metafile_ClipB(ByVal Tag As String, ByVal W As Long, ByVal H As Long)
            If Testo Is Nothing OrElse String.IsNullOrEmpty(Tag) Then Exit Sub
            Dim pict As String = ImmagineAppunti(W, H)
            If pict Is Nothing Then Exit Sub
            Testo = Sostituisci(Testo, Tag, pict, ZoneDinamiche(Testo))
        End Sub

        ' The Clipboard picture as an RTF PNG picture group of W x H twips (pixels x 15 when not
        ' given); Nothing when the Clipboard holds no picture.
        Private Shared Function ImmagineAppunti(ByVal W As Long, ByVal H As Long) As String
            Dim img As Image = Nothing
            Try
                img = Clipboard.GetImage()
            Catch
                img = Nothing
            End Try
            If img Is Nothing Then Return Nothing
            Dim dati As Byte()
            Using ms As New MemoryStream()
                img.Save(ms, ImageFormat.Png)
                dati = ms.ToArray()
            End Using
            If W <= 0 Then W = img.Width * 15
            If H <= 0 Then H = img.Height * 15
            Dim sb As New StringBuilder()
            sb.Append("{\pict\pngblip\picw").Append(img.Width).Append("\pich").Append(img.Height)
            sb.Append("\picwgoal").Append(W).Append("\pichgoal").Append(H).Append(vbCrLf)
            For i As Integer = 0 To dati.Length - 1
                sb.Append(dati(i).ToString("x2"))
                If i Mod 64 = 63 Then sb.Append(vbCrLf)
            Next
            sb.Append("}")
            img.Dispose()
            Return sb.ToString()
        End Function

#End Region

#Region "Interni"

        ' A table of the document: its span and the spans of its rows, as {start, end}.
        Private Class TabellaRtf
            Public Inizio As Integer
            Public Fine As Integer
            Public Righe As New List(Of Integer())
        End Class

        Private Sub ChiudiTabella()
            TagTabella = Nothing
            RigheModello = Nothing
            RigheUscita = Nothing
            RigaCorrente = 0
            RigaLavoro = Nothing
        End Sub

        ' The tags of the current row type as in the template, without the table's own tag.
        Private Function TagsRigaModello() As List(Of String)
            Dim tags As New List(Of String)
            If RigaCorrente = 0 Then Return tags
            For Each m As Match In RegTag.Matches(RigheModello(RigaCorrente - 1))
                If m.Value <> TagTabella Then tags.Add(m.Value)
            Next
            Return tags
        End Function

        ' The table of the tag's first occurrence: the table holding it, or the first one after it.
        Private Function TrovaTabellaTag(ByVal Tag As String) As TabellaRtf
            If Testo Is Nothing OrElse String.IsNullOrEmpty(Tag) Then Return Nothing
            Dim pos As Integer = PosizioneTag(Testo, Tag)
            If pos < 0 Then Return Nothing
            Return TabellaA(TrovaTabelle(Testo), pos)
        End Function

        ' Puts Nuova in place of the open table (found again by its tag) and removes the tag when
        ' it stands before the table.
        Private Sub SostituisciTabella(ByVal Nuova As String)
            Dim pos As Integer = PosizioneTag(Testo, TagTabella)
            If pos < 0 Then Exit Sub
            Dim tab = TabellaA(TrovaTabelle(Testo), pos)
            If tab Is Nothing Then Exit Sub
            Testo = Testo.Substring(0, tab.Inizio) & Nuova & Testo.Substring(tab.Fine)
            If pos < tab.Inizio Then Testo = Testo.Remove(pos, TagTabella.Length)
        End Sub

        Private Function TabellaFissa() As TabellaRtf
            If Testo Is Nothing OrElse InizioTabFissa < 0 Then Return Nothing
            Return TabellaA(TrovaTabelle(Testo), InizioTabFissa)
        End Function

        ' Position of the first occurrence of the tag, -1 when missing.
        Private Shared Function PosizioneTag(ByVal s As String, ByVal Tag As String) As Integer
            For Each m As Match In RegTag.Matches(s)
                If m.Value = Tag Then Return m.Index
            Next
            Return -1
        End Function

        ' Replaces every occurrence of the tag that lies outside the given zones.
        Private Shared Function Sostituisci(ByVal s As String, ByVal Tag As String, ByVal Valore As String, ByVal Zone As List(Of Integer())) As String
            Dim sb As New StringBuilder()
            Dim ultimo As Integer = 0
            For Each m As Match In RegTag.Matches(s)
                If m.Value = Tag AndAlso Not InZona(Zone, m.Index) Then
                    sb.Append(s, ultimo, m.Index - ultimo).Append(Valore)
                    ultimo = m.Index + m.Length
                End If
            Next
            If ultimo = 0 Then Return s
            sb.Append(s, ultimo, s.Length - ultimo)
            Return sb.ToString()
        End Function

        ' The tables of the document, in order.
        Private Shared Function TrovaTabelle(ByVal s As String) As List(Of TabellaRtf)
            Dim tabelle As New List(Of TabellaRtf)
            Dim inizioRiga As Integer = -1
            Dim tab As TabellaRtf = Nothing
            For Each m As Match In RegRiga.Matches(s)
                If Escaped(s, m.Index) Then Continue For
                If m.Groups(1).Value = "trowd" Then
                    If inizioRiga < 0 Then inizioRiga = m.Index
                ElseIf inizioRiga >= 0 Then
                    Dim fine As Integer = m.Index + m.Length
                    If tab IsNot Nothing AndAlso s.Substring(tab.Fine, inizioRiga - tab.Fine).Trim() = "" Then
                        tab.Fine = fine
                    Else
                        tab = New TabellaRtf With {.Inizio = inizioRiga, .Fine = fine}
                        tabelle.Add(tab)
                    End If
                    tab.Righe.Add(New Integer() {inizioRiga, fine})
                    inizioRiga = -1
                End If
            Next
            Return tabelle
        End Function

        ' True when the backslash at i is itself escaped (an odd run of backslashes before it).
        Private Shared Function Escaped(ByVal s As String, ByVal i As Integer) As Boolean
            Dim n As Integer = 0
            While i - n - 1 >= 0 AndAlso s(i - n - 1) = "\"c
                n += 1
            End While
            Return n Mod 2 = 1
        End Function

        ' The table holding position pos, or else the first table after it.
        Private Shared Function TabellaA(ByVal Tabelle As List(Of TabellaRtf), ByVal pos As Integer) As TabellaRtf
            For Each t In Tabelle
                If pos < t.Fine Then Return t
            Next
            Return Nothing
        End Function

        ' The spans of the dynamic tables: those opened by a #TABELLA/D/…# tag.
        Private Shared Function ZoneDinamiche(ByVal s As String) As List(Of Integer())
            Dim zone As New List(Of Integer())
            Dim tabelle As List(Of TabellaRtf) = Nothing
            For Each m As Match In RegTag.Matches(s)
                If TipoTabella(m.Value) = "D" Then
                    If tabelle Is Nothing Then tabelle = TrovaTabelle(s)
                    Dim t = TabellaA(tabelle, m.Index)
                    If t IsNot Nothing Then zone.Add(New Integer() {t.Inizio, t.Fine})
                End If
            Next
            Return zone
        End Function

        Private Shared Function InZona(ByVal Zone As List(Of Integer()), ByVal pos As Integer) As Boolean
            If Zone Is Nothing Then Return False
            For Each z In Zone
                If pos >= z(0) AndAlso pos < z(1) Then Return True
            Next
            Return False
        End Function

        ' "D" or "F" for a table tag (#TABELLA/D/…#, #TABELLA#F#…#), "" for any other tag; read as
        ' the program's DecodeTag reads it.
        Private Shared Function TipoTabella(ByVal Tag As String) As String
            Dim a As String = Tag.ToUpperInvariant().Replace(" ", "")
            Dim p As Integer = a.IndexOf("#TABELLA")
            If p < 0 Then Return ""
            a = a.Substring(p + 8).Replace("#"c, "|"c).Replace("/"c, "|"c)
            If a.StartsWith("|") Then a = a.Substring(1)
            p = a.IndexOf("|"c)
            If p < 0 Then Return ""
            Return a.Substring(0, p).Trim()
        End Function

        ' Inserted text is already RTF (the program escapes it); only its line breaks become \par.
        Private Shared Function TestoRtf(ByVal Valore As String) As String
            If Valore Is Nothing Then Return ""
            Return Valore.Replace(vbCrLf, "\par ").Replace(vbCr, "\par ").Replace(vbLf, "\par ")
        End Function

        ' The document as 7-bit RTF: characters up to 255 as \'hh (cp1252), others as \uN?.
        Private Shared Function TestoAscii(ByVal s As String) As String
            Dim sb As New StringBuilder(s.Length + 256)
            For Each c As Char In s
                Dim n As Integer = Convert.ToInt32(c)
                If n < 128 Then
                    sb.Append(c)
                ElseIf n < 256 Then
                    sb.Append("\'").Append(n.ToString("x2"))
                Else
                    sb.Append("\u").Append(CShort(If(n > 32767, n - 65536, n))).Append("?"c)
                End If
            Next
            Return sb.ToString()
        End Function

        ' The path as given, or with \ turned into / when only that form exists.
        Private Shared Function Percorso(ByVal p As String) As String
            If String.IsNullOrEmpty(p) OrElse p.IndexOf("\"c) < 0 OrElse File.Exists(p) Then Return If(p, "")
            Dim q As String = p.Replace("\"c, "/"c)
            Dim cartella As String = Path.GetDirectoryName(q)
            If File.Exists(q) OrElse (cartella <> "" AndAlso Directory.Exists(cartella)) Then Return q
            Return p
        End Function

#End Region

    End Class

End Namespace
