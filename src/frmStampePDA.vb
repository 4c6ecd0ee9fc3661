' Supports the print form: it reads OleDb tables through the shared connection pconn to build text
' for report tags, works out maintenance costs over the CostiDataIn–CostiDataFin window, and
' parses and escapes text for RTF output. It also loads images and hands them to OggettoRTFTag
' through the clipboard, sized by FattoreScala. Generated report files are opened in the
' associated editor through FindExecutable and Shell. The check-box handlers keep the single-file,
' preview and PDF options consistent. CalcolaCosto adds into CostoMan on every call, so totals
' depend on the caller resetting it first.
Imports System.Data.OleDb
Imports System.IO

Partial Public Class frmStampe
    Inherits System.Windows.Forms.Form

#Region "Dichiarazioni"
#End Region

    ' Generazione TAG riferiti alle tabelle
    Private Function CreaTotale(ByRef Tabella As Object, ByVal sub_idtabbot As Object) As String
        ' wTotale stays Nothing until the first title is found, so the first title gets no leading
        ' separator; two titles "Pompa" and "Valvola" give "-Pompa, -Valvola".
        Dim wID As Integer = 0
        Dim wSQL1 As String = Nothing
        Dim wTotale As String = Nothing
        Try


            ' Only these two table names are handled; any other Tabella builds nothing, and the
            ' function returns Nothing.
            Select Case Tabella
                Case "Tab_Con_RP"
                    ' OleDb binds "?" placeholders by position, so the "@IDtabBot" name given
                    ' below only labels the value.
                    Dim mySQL As String = "select * from " & Tabella & " where IDtabBot=?"
                    Dim mycmd As OleDbCommand = New OleDbCommand(mySQL, pconn)
                    mycmd.Parameters.AddWithValue("@IDtabBot", sub_idtabbot)
                    Dim myreader = mycmd.ExecuteReader
                    If myreader.HasRows = True Then
                        Do While myreader.Read = True
                            ' Each link row's KeyID selects the detail rows whose titles are
                            ' appended. Titles are sorted within one KeyID only; across KeyIDs
                            ' they follow the order of the outer reader.
                            wID = myreader("KeyID")
                            wSQL1 = "select * from Des_componenti where PrimaryKey = " & wID & " order by Titolo"
                            Dim mycmd1 As OleDbCommand = New OleDbCommand(wSQL1, pconn)
                            Dim myreader1 = mycmd1.ExecuteReader
                            If myreader1.HasRows = True Then
                                Do While myreader1.Read = True
                                    If wTotale = Nothing Then
                                        wTotale = "-" & myreader1("titolo")
                                    Else
                                        wTotale = wTotale & ", -" & myreader1("titolo")
                                    End If
                                Loop
                            End If
                            ' The inner reader is closed before the outer loop reads the next row
                            ' and opens another one.
                            myreader1.Close()
                            myreader1 = Nothing
                        Loop
                    End If
                    myreader.Close()

                ' Same pattern as Tab_Con_RP, but KeyID is matched against IDTabBot in Tab_Bottoni
                ' instead of Des_componenti.
                Case "Tab_Con_AN"
                    Dim mySQL As String = "select * from " & Tabella & " where IDtabBot=?"
                    Dim mycmd As OleDbCommand = New OleDbCommand(mySQL, pconn)
                    mycmd.Parameters.AddWithValue("@IDtabBot", sub_idtabbot)
                    Dim myreader = mycmd.ExecuteReader
                    If myreader.HasRows = True Then
                        Do While myreader.Read = True
                            wID = myreader("KeyID")
                            wSQL1 = "select * from Tab_Bottoni where IDTabBot = " & wID & " order by Titolo"
                            Dim mycmd1 As OleDbCommand = New OleDbCommand(wSQL1, pconn)
                            Dim myreader1 = mycmd1.ExecuteReader
                            If myreader1.HasRows = True Then
                                Do While myreader1.Read = True
                                    If wTotale = Nothing Then
                                        wTotale = "-" & myreader1("titolo")
                                    Else
                                        wTotale = wTotale & ", -" & myreader1("titolo")
                                    End If
                                Loop
                            End If
                            myreader1.Close()
                            myreader1 = Nothing
                        Loop
                    End If
                    myreader.Close()

            End Select
        Catch s As Exception
            ' The error is only shown to the user; execution carries on into Finally.
            MsgBox(s.Message)
        Finally
            ' Finally runs even after an error, so titles collected before a failure are still
            ' returned; with none collected the return value stays Nothing.
            If wTotale <> Nothing Then
                CreaTotale = wTotale
            End If
        End Try
    End Function

    ' Trova il nome di un oggetto in base al suo ID
    Private Function TrovaNome(ByVal Table As String, ByVal am_ID As Integer) As String
        Dim nome As String = Nothing
        ' The ID is inserted as text into the query; the table name comes straight from the
        ' caller.
        Dim wSQL = "select * from " + Table + " where ID = " + CStr(am_ID) + ""
        Dim mycmd As OleDbCommand = New OleDbCommand(wSQL, pconn)
        ' The reader is opened outside the Try, so a failing query reaches the caller instead of
        ' the message box.
        Dim myreader = mycmd.ExecuteReader

        Try
            With myreader
                If .HasRows = True Then
                    Do While .Read = True
                        ' If several rows match, the last one's descrizione wins; a DBNull
                        ' description, like no matching row, yields Nothing.
                        nome = IIf(IsDBNull(.Item("descrizione")), Nothing, .Item("descrizione"))
                    Loop
                End If

                .Close()
            End With
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        TrovaNome = nome


    End Function

    ' Calcola il costo della manutenzione
    Private Function CalcolaCosto(ByRef costoCad As Object, ByRef costoCadenza As Object, ByRef costoPeriodicita As Object, ByRef costoDurata As Object, ByRef costoScadenza As Object, ByRef costo As Object) As String
        Dim giorni, factMul As Integer
        Dim ImpUnUo As Double
        ' "A guasto", "Quando occorre" and an empty cadence give factMul 0, which makes the full
        ' cost count once instead of being prorated.
        Select Case costoCad
            Case "A guasto"
                factMul = 0
            Case "Quando occorre"
                factMul = 0
            Case ""
                factMul = 0
            Case Else
                factMul = costoPeriodicita * costoCadenza
        End Select
        ' costoDurata is ByRef, so the caller's variable is also changed from 0 to 1.
        If costoDurata = 0 Then
            costoDurata = 1
        End If

        ' Only deadlines before CostiDataFin contribute; days are counted from the later of the
        ' deadline and CostiDataIn up to CostiDataFin.
        If costoScadenza < CostiDataFin Then
            If costoScadenza > CostiDataIn Then
                giorni = DateDiff("d", costoScadenza, CostiDataFin)
            Else
                giorni = DateDiff("d", CostiDataIn, CostiDataFin)
            End If
            If factMul = 0 Then
                ImpUnUo = Convert.ToDouble(Convert.ToDecimal(costo))
            Else
                ' Prorated cost is costo × giorni / factMul in Decimal, e.g. costo 100, giorni 90,
                ' factMul 30 gives 300.
                ImpUnUo = Convert.ToDouble(Convert.ToDecimal(costo) * CType(giorni, Decimal) / CType(factMul, Decimal))
            End If


        Else
            ' A deadline on or after CostiDataFin contributes 0 but still goes through the
            ' CostoMan sum and the formatting.
            ImpUnUo = 0
        End If
        ' CostoMan is a running total across calls, not reset here.
        CostoMan = CostoMan + ImpUnUo

        ' "N2" formats with two decimals and the current culture's separators, e.g. 1234.5 becomes
        ' "1,234.50" under an English culture.
        CalcolaCosto = ImpUnUo.ToString("N2")

    End Function

    ' Apertura Word Processor
    Private Sub Apri_WordProcessor(ByVal Nome As Object)
        ' A 600-character buffer receives the executable path; null characters and padding are
        ' trimmed on the next step.
        Dim StrEseguibile As String = Space(600)
        Dim Apri As String = Nome
        Dim Parametri As String = ""


        FindExecutable(Apri, Parametri, StrEseguibile)
        StrEseguibile = Trim(Replace(StrEseguibile, vbNullChar, " "))

        ' Fallback when no association is found: wineditor.exe under STS on the drive taken from
        ' WindowsPath, with the file name already appended.
        If StrEseguibile = "" Then
            StrEseguibile = MyLeft(WindowsPath, 2) + "\STS\wineditor.exe  " & Nome
        End If

        If StrEseguibile <> "" Then
            ' When the command line does not already contain the file name, it is cut at ".EXE"
            ' via MyLeft, re-suffixed with "EXE", and both the executable and the file are quoted
            ' so paths with spaces survive Shell.
            If InStr(UCase(StrEseguibile), UCase(Nome)) = 0 Then
                Dim ind As Integer = InStr(UCase(StrEseguibile), ".EXE")
                If ind > 0 Then StrEseguibile = MyLeft(StrEseguibile, ind) + "EXE"
                Dim cNomeApice As Object = """" & Nome & """"
                StrEseguibile = """" & StrEseguibile & """ " & cNomeApice
            End If

            ' vbNormalFocus shows the editor window normally and gives it focus; Shell returns
            ' once the process has started.
            CallWordProcessor(StrEseguibile, vbNormalFocus)
        Else
            MsgBox("Attenzione nessun eseguibile associato a questo tipo di file testo !", MsgBoxStyle.Critical)
        End If
        StrEseguibile = ""
    End Sub
    ''' <summary>
    ''' Math.Abs turns a negative style value positive before it is passed to Shell; the returned
    ''' process id is kept in Val but not otherwise used.
    ''' </summary>
    Public Sub CallWordProcessor(ByVal cmdline As String, ByVal Stile As Long)
        Dim Val As Long
        Val = Shell(cmdline, Math.Abs(Stile))
    End Sub
    Public Sub WaitForProcessToEnd(ByVal cmdline As String, ByVal Stile As Long)
        Dim Val As Long
        Val = Shell(cmdline, Math.Abs(Stile))
    End Sub

    ' Carica materiali nell'array
    Public Sub Carico_167(ByRef Compo As String, ByRef ANA(,) As String, ByRef flag As Integer)
        ' Any runtime error shows its description, then Resume Next continues with the statement
        ' after the failing one.
        On Error GoTo Errore

        Dim ACapo As String = Chr(13) & Chr(10)
        'Flag=0 ANag_pr,    Flag=1 Mart_Parti
        If flag = 1 Then
            Dim indice_Final
            Dim Intervallo As String
            Dim indice_Final_interno As Integer
            Dim indice_iniz As Integer = 0
            Dim indice_scarto As Integer = 0
            ' ReDim without Preserve clears ANA while keeping its bounds, so old data never mixes
            ' with the new parse.
            ReDim ANA(UBound(ANA, 1), UBound(ANA, 2))
            ' An empty string or one with no "|" leaves ANA cleared.
            If Compo = "" Or InStr(Compo, "|") = 0 Then Exit Sub
            If MyLeft(Compo, 2) = ACapo Then
                Compo = Mid(Compo, 3)
            End If

            Do
                ' Records end with CRLF; text after the last CRLF is never parsed because the loop
                ' exits when no further CRLF is found.
                indice_Final = InStr(indice_iniz + 1, Compo, ACapo)
                If indice_Final = 0 Then
                    Exit Sub
                End If
                Intervallo = Mid(Compo, indice_iniz + 1, (indice_Final - indice_iniz - 1))
                Dim indice_Inizio_interno As Integer = 0

                ' Records fill columns from 1 upward and fields fill rows from 1 upward; index 0
                ' in both dimensions stays empty.
                indice_scarto = indice_scarto + 1
                If indice_scarto > UBound(ANA, 2) Then
                    ' Only the record dimension grows, with 10 spare columns each time it runs
                    ' out.
                    ReDim Preserve ANA(UBound(ANA, 1), indice_scarto + 10)
                End If


                Dim inData As Integer = 0
                Do
                    ' A field is the text before each "|"; anything after the last "|" in a record
                    ' is dropped. E.g. "a|b|" CRLF "c|" CRLF gives ANA(1,1)="a", ANA(2,1)="b",
                    ' ANA(1,2)="c".
                    indice_Final_interno = InStr(indice_Inizio_interno + 1, Intervallo, "|")
                    ' A "|" in the first position stores nothing, so a leading empty field is
                    ' skipped; "||" elsewhere stores an empty string.
                    If indice_Final_interno > indice_Inizio_interno And indice_Final_interno > 1 Then

                        inData = inData + 1
                        ANA(inData, indice_scarto) = Mid(Intervallo, indice_Inizio_interno + 1, indice_Final_interno - indice_Inizio_interno - 1)
                        ' Chr(1) marks an embedded line break in stored text and is turned back
                        ' into CRLF.
                        If InStr(ANA(inData, indice_scarto), Chr(1)) > 0 Then
                            ANA(inData, indice_scarto) = Replace(ANA(inData, indice_scarto), Chr(1), ACapo)
                        End If
                        indice_Inizio_interno = indice_Final_interno
                    Else
                        indice_Inizio_interno = indice_Final_interno
                    End If

                Loop Until indice_Final_interno <= 0

                ' indice_Final points at the CR, so indice_iniz + 1 lands just past the LF for the
                ' next Mid and InStr.
                indice_iniz = indice_Final + 1
            Loop Until indice_iniz >= Len(Compo)


            Intervallo = ""
        End If
        Exit Sub
Errore:
        MsgBox(Err.Description)
        Resume Next

    End Sub
    Public Function SostituisciCR(ByVal A As String) As String
        Dim ACapo As String = Chr(13) & Chr(10)
        ' Chr(1) becomes CRLF first so it is then converted to "\par " with real line breaks.
        A = Replace(A, Chr(1), ACapo)
        A = Replace(A, Chr(2), Space(8))             'Da utilizzare per gestire il carattere Tab
        A = Replace(A, "|", "")
        ' Backslashes are replaced before any RTF control sequences are inserted; later
        ' replacements would otherwise turn "\par " and "\'e0" into plain text.
        A = Replace(A, "\", "/")
        A = Replace(A, ACapo, "\par ")
        ' Accented characters become RTF hex escapes of their single-byte codes, e.g. "à" →
        ' "\'e0".
        A = Replace(A, "à", "\'e0")
        A = Replace(A, "ò", "\'f2")
        A = Replace(A, "ù", "\'f9")
        A = Replace(A, "§", "\'a7")
        A = Replace(A, "è", "\'e8")
        A = Replace(A, "é", "\'e9")
        A = Replace(A, "£", "\'a3")
        ' Braces are escaped so the text cannot open or close RTF groups.
        A = Replace(A, "{", "\{")
        A = Replace(A, "}", "\}")

        SostituisciCR = A

    End Function
    Private Function Estrae_DVT(ByRef Stringa As String) As String
        Dim OpDivTotCamp As String
        Dim Div_CampoDiv As Integer
        ' Without "=" the string is returned unchanged; with it, the caller's Stringa is
        ' overwritten, since it is ByRef.
        If InStr(Stringa, "=") = 0 Then
            Estrae_DVT = Stringa
            Exit Function
        Else
            ' The part for OpDivTotCamp is taken before Stringa is replaced on the next line,
            ' because both come from the original value.
            OpDivTotCamp = Trim(UCase(Estrae_Stringa(Stringa, "=", "")))
            Stringa = UCase(Trim(Estrae_Stringa(Stringa, "", "=")))
            If InStr(Stringa, ">") > 0 Then Stringa = Replace(Stringa, ">", "")       'potrei togliere per lasciare il campo di tabella
            If Val(OpDivTotCamp) > 0 Then
                Div_CampoDiv = CInt(Val(OpDivTotCamp))
            Else
                If InStr(OpDivTotCamp, "V") > 0 Then 'variabile 
                    If InStr(UCase(OpDivTotCamp), "L") > 0 Then  ' è un RIF.EXCEL

                    End If
                ElseIf MyLeft(OpDivTotCamp, 1) = "R" Then   ' è complessa
                    If InStr(OpDivTotCamp, "{") > 0 Then
                        ' This breaks into the debugger only when one is attached; otherwise it
                        ' has no effect.
                        If System.Diagnostics.Debugger.IsAttached Then Stop
                    End If
                    If InStr(OpDivTotCamp, ">") > 0 Then    ' potrei togliere per lasciare il campo di tabella
                        OpDivTotCamp = Replace(OpDivTotCamp, ">", "")
                    End If
                    ' For an "R" specification, the number after the leading letter, with any ">"
                    ' removed, is read with Val.
                    Div_CampoDiv = CInt(Val(Mid(OpDivTotCamp, 2)))
                End If
            End If
            Estrae_DVT = Stringa

        End If

    End Function
    ' Converte un tipo immagine da byte in immagine
    Private Function GetImageFromByteArray(picData As Byte()) As Drawing.Image
        If picData Is Nothing Then Return Nothing
        ' When the data starts with bytes 0x15 0x1C, the first 0x4E (78) bytes are skipped before
        ' decoding. The first two bytes are read outside the Try, so a shorter array throws to the
        ' caller.
        Dim offset As Integer = CType(IIf(picData(0) = &H15 AndAlso picData(1) = &H1C, &H4E, 0), Integer) ' BMP Bug
        Dim ImageTest As Drawing.Image = Nothing
        ' Data that cannot be decoded leaves ImageTest as Nothing instead of raising an error.
        Try
            ImageTest = Drawing.Image.FromStream(New MemoryStream(picData, offset, picData.Length - offset))
        Catch
        End Try
        Return ImageTest
    End Function
    Private Sub Immagine(ByRef Tag1 As Object, ByRef Tabella As Object, ByRef CAMPO As Object, ByRef ValueCampo As Object, ByRef Contesto As Object, ByRef ns As Object)
        ' Errors are absorbed: the number is stored and execution resumes at the next statement.
        On Error GoTo errorhandler
        Dim NomeTempFile As String = TempFileImmagine()
        Dim ErrFlag As Integer

        ' si potrebbe inserire la contromisure x vedere se è stata già trovata l'immagine
        ' ripassare anche il tag che per qualche motivo non è stato trovato
        If ErrFlag Then
            OggettoRTFTag.SostituisciStrTagRigaCorrenteTabella(Tag1, "")
            Exit Sub
        End If

        ' A non-empty Tabella with an empty CAMPO is a file path whose DATI$ and PROG$
        ' placeholders become MyPath and AppPath. Otherwise the field value is written to a
        ' temporary file, which is then loaded as the image.
        If Tabella <> "" And CAMPO = "" Then
            CAMPO = Replace(Tabella, "\\", "\")
            CAMPO = Replace(CAMPO, "DATI$", MyPath)
            CAMPO = Replace(CAMPO, "PROG$", AppPath)
        Else
            Dim Num As Short = 0
            Num = FreeFile()
            FileOpen(Num, NomeTempFile, OpenMode.Binary)
            Dim str As String = "" & ValueCampo
            FilePut(Num, str)
            str = ""
            FileClose(Num)
            Num = Nothing
            CAMPO = NomeTempFile
        End If
        ' A missing or zero-length file replaces the tag with an empty string.
        If EsisteFile(CAMPO) And FileLen(CAMPO) > 0 Then
            Dim InitImage As Bitmap = Image.FromFile(CAMPO)
            ' The clipboard is overwritten with the image during the insertion and cleared
            ' afterwards, so its earlier contents are lost.
            Clipboard.Clear()
            Clipboard.SetImage(InitImage)

            ' WidthI and HeightI start at 0, so FattoreScala always takes its pixel × 15 branch
            ' here; a 200×100 image gives 3000×1500.
            Dim WidthI As Long
            Dim HeightI As Long
            FattoreScala(InitImage, WidthI, HeightI)

            ' A Contesto other than these three inserts nothing and leaves the tag in place,
            ' though the bitmap is still disposed.
            Select Case Contesto
                Case "TABELLA"
                    OggettoRTFTag.SostituisciTagRigaCorrente_Metafile_ClipB(Tag1, WidthI, HeightI)
                Case "TABELLA FISSA"
                    OggettoRTFTag.SostituisciTagTabFissa_Metafile_ClipB(Tag1, WidthI, HeightI)
                Case "CELLA"
                    OggettoRTFTag.SostituisciTag_Metafile_ClipB(Tag1, WidthI, HeightI)
            End Select
            InitImage.Dispose()
        Else
            OggettoRTFTag.SostituisciStrTagRigaCorrenteTabella(Tag1, "")
        End If
        Clipboard.Clear()
        Exit Sub
errorhandler:
        Dim Errore As Long = Err.Number()
        Resume Next

    End Sub
    Private Sub FattoreScala(ByRef FSBitmap As Object, ByRef WidthI As Object, ByRef HeightI As Object)

        ' With no target size, the size is the pixel size times 15.
        If WidthI = 0 Or HeightI = 0 Then
            WidthI = FSBitmap.Width * 15
            HeightI = FSBitmap.Height * 15
            Exit Sub
        End If

        ' Otherwise Scala is the smaller of the width and height ratios. E.g. a 3000×1500 box for
        ' a 200×100 image gives ratios 15 and 15, so Scala is 15 and the result is 3000×1500.
        Dim Scala As Double = WidthI / FSBitmap.Width

        ' Choose the smaller scale value
        If (HeightI / FSBitmap.Height) < Scala Then
            Scala = HeightI / FSBitmap.Height
        End If
        If Scala > 1 Then
            WidthI = FSBitmap.Width * Scala
            HeightI = FSBitmap.Height * Scala
        Else
            WidthI = WidthI * Scala
            HeightI = HeightI * Scala
        End If
    End Sub
#Region "stampe unico"
    ''' <summary>
    ''' Each label opens its own report file, named by the matching field.
    ''' </summary>
    Private Sub Lab_gen_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Lab_gen.Click
        Apri_WordProcessor(nome_gen)
    End Sub
    Private Sub Lab_Costi_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Lab_Costi.Click
        Apri_WordProcessor(nome_cost)
    End Sub
    Private Sub Lab_si_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Lab_si.Click
        Apri_WordProcessor(nome_sint)
    End Sub
    Private Sub Lab_sc_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Lab_sc.Click
        Apri_WordProcessor(nome_scon)
    End Sub
    Private Sub Lab_sp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Lab_sp.Click
        Apri_WordProcessor(nome_spre)
    End Sub
    Private Sub Lab_mm_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Lab_mm.Click
        Apri_WordProcessor(nome_man)
    End Sub
    Private Sub Lab_FV_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Lab_FV.Click
        Apri_WordProcessor(nome_fivi)
    End Sub
    Private Sub Lab_mu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Lab_mu.Click
        Apri_WordProcessor(nome_uso)
    End Sub
    Private Sub Lab_AV_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Lab_AV.Click
        Apri_WordProcessor(nome_arve)
    End Sub
    Private Sub Lab_AR_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Lab_AR.Click
        Apri_WordProcessor(nome_quar)
    End Sub
    Private Sub Lab_InStampa_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Lab_InStampa.Click
        ' The combined file MyPath + Opera_Stampa + "_tot.RTF" opens only when single-file output
        ' is selected.
        If Check_unico.Checked = True Then Apri_WordProcessor(MyPath + Opera_Stampa + "_tot.RTF")
    End Sub

    Private Sub Check_unico_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Check_unico.CheckedChanged
        ' Turning off single-file output clears both preview and PDF; each assignment raises the
        ' matching handler below.
        If Me.Check_unico.Checked = False Then
            Check_pdf.Checked = False
            Check_preview.Checked = False
        End If
    End Sub

    Private Sub Check_preview_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Check_preview.CheckedChanged
        ' Preview and PDF exclude each other, and either one forces single-file output on.
        If Check_preview.Checked = True Then
            Check_unico.Checked = True
            Check_pdf.Checked = False
            Exit Sub
        End If
        ' Unchecking preview turns single-file output off only if PDF is also off.
        If Check_pdf.Checked = False Then Check_unico.Checked = False
    End Sub

    Private Sub Check_pdf_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Check_pdf.CheckedChanged
        If Check_pdf.Checked = True Then
            Check_unico.Checked = True
            Check_preview.Checked = False
            Exit Sub
        End If
        ' Mirrors the preview handler: single-file output stays on while preview is still checked.
        If Check_preview.Checked = False Then Check_unico.Checked = False
    End Sub
    Private Sub Ck_gen_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Ck_gen.CheckedChanged

        ' Any change to Ck_gen, checking or unchecking, clears the general report label.
        Lab_gen.Text = Nothing

    End Sub

#End Region
End Class
