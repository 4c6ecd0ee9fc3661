Imports System.Data.OleDb
Imports Microsoft.Office.Interop
Partial Public Class frmStampe
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Ticks every checkbox placed directly in the seven panels. Boxes inside nested containers
    ''' inside a panel are not reached, because Controls lists only direct children.
    ''' </summary>
    Private Sub AttivaCheck()
        For Each c As CheckBox In TLPGenerale.Controls.OfType(Of CheckBox)()
            If TypeOf c Is CheckBox Then
                c.Checked = True
            End If
        Next

        For Each c As CheckBox In TLPProg.Controls.OfType(Of CheckBox)()
            If TypeOf c Is CheckBox Then
                c.Checked = True
            End If
        Next

        For Each c As CheckBox In TLPManMan.Controls.OfType(Of CheckBox)()
            If TypeOf c Is CheckBox Then
                c.Checked = True
            End If
        Next

        For Each c As CheckBox In TLPManUso.Controls.OfType(Of CheckBox)()
            If TypeOf c Is CheckBox Then
                c.Checked = True
            End If
        Next

        For Each c As CheckBox In TLPFineVita.Controls.OfType(Of CheckBox)()
            If TypeOf c Is CheckBox Then
                c.Checked = True
            End If
        Next
        'TLP AREEVERDI ---------------------------------------------------------------------------------------
        For Each c As CheckBox In TLPAreeVerdi.Controls.OfType(Of CheckBox)()
            If TypeOf c Is CheckBox Then
                c.Checked = True
            End If
        Next
        'TLP ARIA ------------------------------------------------------------------------------------------------
        For Each c As CheckBox In TLPAria.Controls.OfType(Of CheckBox)()
            If TypeOf c Is CheckBox Then
                c.Checked = True
            End If

        Next
        ' These clears run after the panel loops, so the listed boxes end up unticked even if they
        ' sit in one of the panels above. Moving them before the loops would let the loops tick
        ' them again.
        Ck_Costi.Checked = False
        Ck_sp_rq_nor.Checked = False
        Ck_mm_rq_nor.Checked = False
        Ck_mm_imm.Checked = False
        Ck_mu_imm.Checked = False
        Ck_av_co.Checked = False
        Ck_av_in.Checked = False
        Ck_av_imm.Checked = False
        Ck_ar_co.Checked = False
        Ck_ar_in.Checked = False
        Ck_ar_imm.Checked = False
        Ck_fv_co.Checked = False
        Ck_fv_in.Checked = False
        Ck_fv_imm.Checked = False
        Ck_fv_an.Checked = False
    End Sub

    ''' <summary>
    ''' Clears the first four panels here and the other three through DisattivaCheck_Altro. Calling
    ''' DisattivaCheck_Altro alone leaves TLPGenerale, TLPProg, TLPManMan and TLPManUso as they
    ''' were.
    ''' </summary>
    Private Sub DisattivaCheck()

        For Each c As CheckBox In TLPGenerale.Controls.OfType(Of CheckBox)()
            If TypeOf c Is CheckBox Then
                c.Checked = False
            End If
        Next

        For Each c As CheckBox In TLPProg.Controls.OfType(Of CheckBox)()
            If TypeOf c Is CheckBox Then
                c.Checked = False
            End If
        Next

        For Each c As CheckBox In TLPManMan.Controls.OfType(Of CheckBox)()
            If TypeOf c Is CheckBox Then
                c.Checked = False
            End If
        Next

        For Each c As CheckBox In TLPManUso.Controls.OfType(Of CheckBox)()
            If TypeOf c Is CheckBox Then
                c.Checked = False
            End If
        Next

        DisattivaCheck_Altro()

    End Sub

    Private Sub DisattivaCheck_Altro()



        'TLP FineVita
        For Each c As CheckBox In TLPFineVita.Controls.OfType(Of CheckBox)()
            If TypeOf c Is CheckBox Then
                c.Checked = False
            End If
        Next
        'TLP AREEVERDI ---------------------------------------------------------------------------------------
        For Each c As CheckBox In TLPAreeVerdi.Controls.OfType(Of CheckBox)()
            If TypeOf c Is CheckBox Then
                c.Checked = False
            End If
        Next
        'TLP ARIA ------------------------------------------------------------------------------------------------
        For Each c As CheckBox In TLPAria.Controls.OfType(Of CheckBox)()
            If TypeOf c Is CheckBox Then
                c.Checked = False
            End If

        Next

    End Sub

    ''' <summary>
    ''' Empties label text and saved names but leaves label visibility alone. Pulisci_label hides
    ''' the same ten labels without touching their text.
    ''' </summary>
    Private Sub Pulisci_tutto()
        'pulizia del testo delle label
        Lab_gen.Text = Nothing
        Lab_Costi.Text = Nothing
        Lab_si.Text = Nothing
        Lab_sp.Text = Nothing
        Lab_sc.Text = Nothing
        Lab_mm.Text = Nothing
        Lab_mu.Text = Nothing
        Lab_FV.Text = Nothing
        Lab_AV.Text = Nothing
        Lab_AR.Text = Nothing

        'pulizia delle variabili dei nomi salvati
        nome_gen = Nothing
        nome_sint = Nothing
        nome_scon = Nothing
        nome_spre = Nothing
        nome_man = Nothing
        nome_uso = Nothing
        nome_cost = Nothing
        nome_fivi = Nothing
        nome_arve = Nothing 'pulisce il nome del brogliaccio dell'area verde
        nome_quar = Nothing 'pulisce nome documento cartografia ARIA


    End Sub


    Private Sub Pulisci_label()
        'pulisce le label che al momento della stampa riportano il nome del documento generato
        'così che non sia erroneamente possibile sovrascrivere senza sapere quale documento si andrà a modificare
        Lab_gen.Visible = False
        Lab_Costi.Visible = False
        Lab_mm.Visible = False
        Lab_mu.Visible = False
        Lab_si.Visible = False
        Lab_sc.Visible = False
        Lab_sp.Visible = False
        Lab_FV.Visible = False
        Lab_AV.Visible = False
        Lab_AR.Visible = False
    End Sub

    ''' <summary>
    ''' Resets the print code to an empty string in five tables, but resets the fl_st flag only in
    ''' Subsistemi, Componenti and Schede. Any exception shows a message and ends the method, so the
    ''' tables after the failing one stay unchanged.
    ''' </summary>
    Private Sub Pulisci_flag_stampa()
        'pulisce il codice assegnato alle varie voci
        Try
            Dim my_sql As String
            Dim my_cmd As New OleDb.OleDbCommand
            Dim my_dr As OleDbDataReader
            ' The reader stays open on pconn while STcmd runs each UPDATE. STcmd must already be
            ' set up with a connection before this method is called.
            my_cmd.Connection = pconn
            my_sql = "Select * from Subsistemi"
            my_cmd.CommandText = my_sql
            my_dr = my_cmd.ExecuteReader
            If my_dr.HasRows Then
                Do Until my_dr.Read = False
                    ' Two Chr(34) put "" into the SQL as an empty string literal. Concatenating
                    ' False writes the word False into the statement.
                    STcmd.CommandText = "UPDATE Subsistemi SET Codice = " & Chr(34) & Chr(34) & " , fl_st = " & False & " WHERE IDsubsistema=" & my_dr.Item("idsubsistema") & ";"
                    STcmd.ExecuteNonQuery()
                Loop
            End If
            my_dr.Close()
            my_dr = Nothing
            my_sql = "Select * from Componenti"
            my_cmd.CommandText = my_sql
            my_dr = my_cmd.ExecuteReader
            If my_dr.HasRows Then
                Do Until my_dr.Read = False
                    STcmd.CommandText = "UPDATE Componenti SET Codice = " & Chr(34) & Chr(34) & " , fl_st = " & False & " WHERE IDComponente=" & my_dr.Item("IDComponente") & ";"
                    STcmd.ExecuteNonQuery()
                Loop

            End If
            my_dr.Close()
            my_dr = Nothing
            my_sql = "Select * from Des_Componenti"
            my_cmd.CommandText = my_sql
            my_dr = my_cmd.ExecuteReader
            If my_dr.HasRows Then
                Do Until my_dr.Read = False
                    STcmd.CommandText = "UPDATE Des_Componenti SET Codice = " & Chr(34) & Chr(34) & _
                                            " WHERE PrimaryKey=" & my_dr.Item("PrimaryKey") & ";"
                    STcmd.ExecuteNonQuery()
                Loop

            End If
            my_dr.Close()
            my_dr = Nothing


            my_sql = "Select * from Schede"
            my_cmd.CommandText = my_sql
            my_dr = my_cmd.ExecuteReader
            If my_dr.HasRows Then
                Do Until my_dr.Read = False
                    STcmd.CommandText = "UPDATE Schede SET Codice = " & Chr(34) & Chr(34) & " , fl_st = " & False & " WHERE IDSchede=" & my_dr.Item("IDSchede") & ";"
                    STcmd.ExecuteNonQuery()

                Loop

            End If
            my_dr.Close()
            my_dr = Nothing

            my_sql = "Select * from Tab_Bottoni"
            my_cmd.CommandText = my_sql
            my_dr = my_cmd.ExecuteReader
            If my_dr.HasRows Then
                Do Until my_dr.Read = False
                    STcmd.CommandText = "UPDATE Tab_Bottoni SET Codice = " & Chr(34) & Chr(34) & " WHERE IDTabBot=" & my_dr.Item("IDTabBot") & ";"
                    STcmd.ExecuteNonQuery()
                Loop

            End If
            my_dr.Close()
            my_dr = Nothing

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the current maximum of column ID, not the next free value, so callers must add one
    ''' themselves. Table and column names are concatenated into the SQL and must be plain
    ''' identifiers.
    ''' </summary>
    Private Function NewId(ByRef Tabella As String, ByVal ID As String) As Integer

        Dim maxid As String = "SELECT MAX(" + ID + ") FROM " + Tabella
        NewId = 0
        Try
            Using command As New OleDb.OleDbCommand(maxid, pconn)
                ' On an empty table MAX gives DBNull, which cannot convert to Integer. The
                ' exception is shown and the function returns 0.
                NewId = command.ExecuteScalar
            End Using
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Fills Stampa_RP_Schede with one row per requirement to print. my_control picks the path:
    ''' "tabbottoni" drops repeated KeyID values and "descompo" drops repeated Codice values. Any
    ''' other value only empties the table.
    ''' </summary>
    Private Sub Crea_Elenco_Requisiti(ByVal my_sql_RP As String, ByVal my_control As String)

        Dim findkey As String = Nothing
        Dim findRP As String = Nothing
        Dim tempCMD As OleDbCommand

        'pulizia della tabella per rigenerare i codici
        tempCMD = New OleDbCommand("Delete * from Stampa_RP_Schede", pconn)
        tempCMD.ExecuteNonQuery()

        'elenco requisiti prestazionali sporadica
        Dim my_cmd As OleDbCommand
        Dim my_dr As OleDbDataReader
        Dim my_cmd1 As OleDbCommand
        Dim my_dr1 As OleDbDataReader

        Select Case my_control
            'Tabbottoni------------------------------------------------------------------------------------------------------------------------------------------------------
            Case "tabbottoni"
                my_cmd = New OleDbCommand(my_sql_RP, pconn)
                my_dr = my_cmd.ExecuteReader
                If my_dr.HasRows Then
                    Do Until my_dr.Read = False
                        'prima vengono trovate le voci dei bottoni che hanno il flag di stampa attivo così che possano
                        'essere successivamente cercati i codici che hanno tra le descrizioni la voce di stampa
                        Dim my_idtabbot = my_dr.Item("idtabbot")
                        ' OleDb binds ? placeholders by position, not by name, so parameters must
                        ' be added in the order the placeholders appear.
                        Dim my_sql_findRP As String = "select * from Tab_Con_RP where fl_stampa=true and IDTabBot = ? order by KeyID"
                        my_cmd1 = New OleDbCommand(my_sql_findRP, pconn)
                        my_cmd1.Parameters.AddWithValue("@IDTabBot", my_idtabbot)
                        my_dr1 = my_cmd1.ExecuteReader

                        If my_dr1.HasRows Then
                            'adesso vengono cercati i codici che hanno tra le loro descrizioni la voce 
                            'di stampa delle voci prima trovate
                            Do Until my_dr1.Read = False
                                findkey = "select * from Des_componenti where PrimaryKey = ?"
                                Dim my_cmd_findkey As New OleDb.OleDbCommand(findkey, pconn)
                                my_cmd_findkey.Parameters.AddWithValue("@PrimaryKey", my_dr1.Item("KeyID"))
                                Dim my_dr_findkey As OleDbDataReader = my_cmd_findkey.ExecuteReader
                                Do Until my_dr_findkey.Read = False

                                    ' Descriptions with no Codice are skipped and so never reach
                                    ' the printed list.
                                    If my_dr_findkey.Item("Codice") IsNot DBNull.Value Then
                                        'vengono aggiunti a Stampa_RP_schede
                                        findRP = "INSERT INTO Stampa_RP_Schede " & _
                                                   "([IDTabBot],[KeyID],[Codice])" & _
                                                   " VALUES (?,?,?)"
                                        Try
                                            STcmd = New OleDbCommand(findRP, pconn)

                                            With STcmd
                                                .Parameters.AddWithValue("@IDTabBot", my_dr1.Item("IDTabBot"))
                                                .Parameters.AddWithValue("@KeyID", my_dr1.Item("KeyID"))
                                                .Parameters.AddWithValue("@Codice", my_dr_findkey.Item("Codice"))

                                                .ExecuteNonQuery()
                                            End With
                                        Catch ex As Exception
                                            MsgBox(ex.Message)

                                        End Try

                                    End If

                                Loop
                                my_dr_findkey.Close()
                            Loop
                        End If
                        my_dr1.Close()

                    Loop
                    my_dr.Close()
                End If
                my_dr = Nothing

                'la selezione delle voci viene fatta per codice, così che occorra una sola copia 
                'anche se è legata a più voci con lo stesso codice

                Dim findall As String = "select * from Stampa_RP_Schede order by Codice, KeyID"
                'Create a DataAdapter to handle the query 
                Dim dad11 As OleDbDataAdapter = New OleDbDataAdapter(findall, pconn)
                Dim dad1_com As OleDbCommandBuilder = New OleDbCommandBuilder(dad11)
                ' Populate a new data table and bind it to the BindingSource.
                Dim table1 As DataTable = New DataTable
                Dim bSourceFindAll As New BindingSource
                ' The collected rows must be loaded into table1 before the DELETE below, because
                ' that DELETE empties the only other copy of them.
                dad11.Fill(table1)
                bSourceFindAll.DataSource = table1

                'pulizia della tabella per rigenerare i codici
                tempCMD = New OleDbCommand("Delete * from Stampa_RP_Schede", pconn)
                tempCMD.ExecuteNonQuery()
                'adesso viene selezionato il primo codice disponibile e successivamente gli altri 
                'facendosi passare di volta in volta il record precedente
                Try
                    ' With no collected rows, Exit Try skips the loop. The Finally block still
                    ' disposes the adapter, builder, table and binding source.
                    If bSourceFindAll.Count = 0 Then Exit Try
                    bSourceFindAll.MoveFirst()
                    'prime di iniziare a leggere i diversi codici occorre memorizzare il valore della prima chiave che viene trovata
                    'e successivamente scartare altri record eventualmente presenti per la stessa descrizione            
                    Dim keysaved As String = table1.Rows(0).Item("KeyID")
                    For k_bsource = 1 To bSourceFindAll.Count

                        ' Position starts at 0 and MoveNext advances it by one per pass, so it
                        ' walks table1 row by row.
                        Dim dataRowView_bSource As DataRow = table1.Rows(bSourceFindAll.Position)

                        With dataRowView_bSource
                            If bSourceFindAll.Position + 1 <= bSourceFindAll.Count Then
                                ' Position = 0 forces the first row in, whatever keysaved holds.
                                If Not .Item("KeyID") = keysaved Or bSourceFindAll.Position = 0 Then

                                    'vengono aggiunti a Stampa_RP_schede
                                    Try
                                        ' findRP still holds the INSERT built in the first loop.
                                        ' It is always set when table1 has rows, because the table
                                        ' was emptied at the start and only that INSERT filled it.
                                        STcmd = New OleDbCommand(findRP, pconn)

                                        With STcmd
                                            .Parameters.AddWithValue("@IDTabBot", dataRowView_bSource.Item("IDTabBot"))
                                            .Parameters.AddWithValue("@KeyID", dataRowView_bSource.Item("KeyID"))
                                            .Parameters.AddWithValue("@Codice", dataRowView_bSource.Item("Codice"))

                                            .ExecuteNonQuery()
                                            keysaved = dataRowView_bSource.Item("KeyID")
                                        End With
                                    Catch ex As Exception
                                        MsgBox(ex.Message)

                                    End Try
                                End If
                                bSourceFindAll.MoveNext()
                            End If
                        End With
                    Next
                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    dad11.Dispose()
                    dad1_com.Dispose()
                    table1.Dispose()
                    bSourceFindAll.Dispose()
                End Try

            Case "descompo"
                'bisogna trovare le voci che hanno al suo interno le imm,mu,mm,cs,cs
                'ed i relativi codici
                my_cmd = New OleDbCommand(my_sql_RP, pconn)
                my_dr = my_cmd.ExecuteReader
                If my_dr.HasRows Then
                    Do Until my_dr.Read = False
                        'vengono distinte le voci per codice

                        findkey = "select * from Des_componenti where IDComponente=? " & _
                                                    "and bottone ='bot4' and mm=true order by IDComponente, codice"
                        Dim my_cmd_findkey As New OleDb.OleDbCommand(findkey, pconn)
                        my_cmd_findkey.Parameters.AddWithValue("@IDComponente", my_dr.Item("IDComponente").ToString())
                        Dim my_dr_findkey As OleDbDataReader = my_cmd_findkey.ExecuteReader
                        Do Until my_dr_findkey.Read = False
                            If my_dr_findkey.Item("Codice") IsNot DBNull.Value Then
                                'vengono aggiunti a Stampa_RP_schede
                                findRP = "INSERT INTO Stampa_RP_Schede " & _
                                           "([IDTabBot],[KeyID],[Codice])" & _
                                           " VALUES (?,?,?)"
                                Try
                                    STcmd = New OleDbCommand(findRP, pconn)

                                    With STcmd
                                        ' Rows from this path do not come from a button, so
                                        ' IDTabBot is stored as 0.
                                        .Parameters.AddWithValue("@IDTabBot", "0")
                                        .Parameters.AddWithValue("@KeyID", my_dr_findkey.Item("PrimaryKey"))
                                        .Parameters.AddWithValue("@Codice", my_dr_findkey.Item("Codice"))

                                        .ExecuteNonQuery()
                                    End With
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try
                            End If
                        Loop
                        my_dr_findkey.Close()
                    Loop
                End If
                my_dr.Close()

                my_dr = Nothing

                'la selezione delle voci viene fatta per codice, così che occorra una sola copia 
                'anche se è legata a più voci con lo stesso codice

                Dim findall As String = "select * from Stampa_RP_Schede order by Codice"
                'Create a DataAdapter to handle the query 
                Dim dad11 As OleDbDataAdapter = New OleDbDataAdapter(findall, pconn)
                Dim dad1_com As OleDbCommandBuilder = New OleDbCommandBuilder(dad11)
                ' Populate a new data table and bind it to the BindingSource.
                Dim table1 As DataTable = New DataTable
                Dim bSourceFindAll As New BindingSource
                dad11.Fill(table1)
                bSourceFindAll.DataSource = table1

                'pulizia della tabella per rigenerare i codici
                tempCMD = New OleDbCommand("Delete * from Stampa_RP_Schede", pconn)
                tempCMD.ExecuteNonQuery()
                'adesso viene selezionato il primo codice disponibile e successivamente gli altri 
                'facendosi passare di volta in volta il record precedente
                Try
                    If bSourceFindAll.Count = 0 Then Exit Try
                    bSourceFindAll.MoveFirst()
                    'prime di iniziare a leggere i diversi codici occorre memorizzare il valore della prima chiave che viene trovata
                    'e successivamente scartare altri record eventualmente presenti per la stessa descrizione
                    Dim codicesaved As String = table1.Rows(0).Item("Codice")
                    For k_bsource = 1 To bSourceFindAll.Count

                        Dim dataRowView_bSource As DataRow = table1.Rows(bSourceFindAll.Position)

                        With dataRowView_bSource
                            If bSourceFindAll.Position + 1 <= bSourceFindAll.Count Then
                                If Not .Item("Codice") = codicesaved Or bSourceFindAll.Position = 0 Then

                                    'vengono aggiunti a Stampa_RP_schede
                                    Try
                                        STcmd = New OleDbCommand(findRP, pconn)

                                        With STcmd
                                            .Parameters.AddWithValue("@IDTabBot", dataRowView_bSource.Item("IDTabBot"))
                                            .Parameters.AddWithValue("@KeyID", dataRowView_bSource.Item("KeyID"))
                                            .Parameters.AddWithValue("@Codice", dataRowView_bSource.Item("Codice"))

                                            .ExecuteNonQuery()
                                            codicesaved = dataRowView_bSource.Item("Codice")
                                        End With
                                    Catch ex As Exception
                                        MsgBox(ex.Message)

                                    End Try
                                End If
                                bSourceFindAll.MoveNext()
                            End If
                        End With
                    Next
                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    dad11.Dispose()
                    dad1_com.Dispose()
                    table1.Dispose()
                    bSourceFindAll.Dispose()
                End Try



        End Select





    End Sub

    ''' <summary>
    ''' Returns a day weight for the interval unit so entries can be ordered by length. Only the
    ''' unit is weighed, not the count that goes with it.
    ''' </summary>
    Private Function ControllaCadenza(ByRef f_cad As String) As Integer

        'la funzione assegna un valore numerico così da poter ordinare le voci
        '1 per tutte le cadenze in giorni
        '7 per tutte le cadenze in settimane
        '30 per tutte le cadenze in mesi
        '365 per tutte le cadenze in anni
        '0 quando non c'è una cadenza
        Dim cad As Integer = 0
        Select Case f_cad
            Case "Giorni", "Giorno"
                cad = 1
            Case "Settimane", "Settimana"
                cad = 7
            Case "Mesi", "Mese"
                ' Months count as 30 and years as 365, so the weights rank the units (Settimane at
                ' 7 below Mesi at 30) rather than give exact day counts.
                cad = 30
            Case "Anni", "Anno"
                cad = 365
            Case "A guasto", "Quando occorre"
                cad = 0
        End Select
        ' Any string not listed, including Nothing, also gives 0, the same as "A guasto" and
        ' "Quando occorre".
        Return cad
    End Function

End Class
