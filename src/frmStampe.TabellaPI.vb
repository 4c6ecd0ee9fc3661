' Fills the Stampa_Temp work table for printing the intervention plan, with one row per 'B_inma'
' button found by walking Fabbricati, then Subsistemi, Componenti and Schede. After PulisciTabelle
' runs, four nested OleDbDataReaders on the shared pconn connection go down the hierarchy, and the
' innermost loop inserts each button row through the form-level STcmd. The row's interval text
' comes from ControllaCadenza, and its company and procedure names come from TrovaNome.
' ProgressBarStampe steps once per successful insert, and the Com_Esci_C flag ends the whole walk
' after the current button.
Imports System.Data.OleDb

Partial Public Class frmStampe
    Inherits System.Windows.Forms.Form



    '---------------------------------------------------
    '  Creazione tabella in lavoro, per stampa PIANO DI INTERVENTO
    '---------------------------------------------------
    Private Sub Crea_Tabella_PI()

        Dim STsql As String = Nothing
        Dim STsql1 As String = Nothing
        Dim STsql2 As String = Nothing
        Dim St_Sottosis As String
        Dim St_Compo As String
        Dim St_Schede As String
        Dim St_Tabella As String = Nothing
        Dim St_Bottoni As String

        Dim COM_Stampa_Periodicita As String
        Dim COM_St_Sottosis As String
        Dim COM_St_Compo As String
        Dim COM_St_Schede As String = Nothing
        Dim COM_Bottoni As String = Nothing
        Dim COM_Stampa As String

        ' These counters restart for each parent row. Only Numero_Subsis changes the output, since
        ' it decides whether IDOpera and IDFabbricato are written. Numero_Compos and Numero_Schede
        ' are only counted.
        Dim Numero_Subsis As Integer
        Dim Numero_Compos As Integer
        Dim Numero_Schede As Integer

        'Pulizie della tabella di lavoro
        PulisciTabelle()

        'seleziona gli impianti
        STsql = "select * from Fabbricati order by IDFabbricato"

        ' This outer reader stays open while every inner reader for the current building is opened
        ' and closed on the same pconn.
        Dim Com_Imp_PI As New OleDbCommand(STsql, pconn)
        Dim Imp_PI As OleDbDataReader = Com_Imp_PI.ExecuteReader

        While Imp_PI.Read

            'seleziona i sottosistemi
            STsql1 = "select * from Subsistemi where idfabbricato=? and fl_st=true and vuoto<>3 order by IDInserimento"

            ' OleDb binds the "?" placeholders by position, not by name, so the order of
            ' AddWithValue calls must match the order of the placeholders.
            Dim Com_SottoSiste_PI As New OleDbCommand(STsql1, pconn)
            Com_SottoSiste_PI.Parameters.AddWithValue("@IDFabbricato", Imp_PI("IDFabbricato"))
            Dim SottoSiste_PI As OleDbDataReader = Com_SottoSiste_PI.ExecuteReader

            ' Resetting the counter for each building means the first subsystem of every building
            ' counts as 1.
            Numero_Subsis = 0
            While SottoSiste_PI.Read
                St_Sottosis = SottoSiste_PI("Codice")
                Numero_Subsis += 1

                'seleziona i componenti
                STsql2 = "select * from Componenti where IDSubsistema = ? and fl_st=true order by idinserimento"
                Dim Com_Compo_PI As New OleDbCommand(STsql2, pconn)
                Com_Compo_PI.Parameters.AddWithValue("@IDSubsistema", SottoSiste_PI("IDSubsistema"))
                Dim Compo_PI As OleDbDataReader = Com_Compo_PI.ExecuteReader

                Numero_Compos = 0
                ' On an empty result the While loop would not run anyway. Compo_PI is closed
                ' further down whether or not it had rows.
                If Compo_PI.HasRows = True Then
                    While Compo_PI.Read
                        St_Compo = Compo_PI("Codice")
                        Numero_Compos += 1

                        'seleziona le schede del componente
                        COM_St_Schede = "select * from Schede where IDComponente = ? and fl_st=true order by idinserimento"
                        Dim Com_DB_SchedePI As New OleDbCommand(COM_St_Schede, pconn)
                        Com_DB_SchedePI.Parameters.AddWithValue("@IDComponente", Compo_PI("IDComponente"))
                        Dim Db_SchedePI As OleDbDataReader = Com_DB_SchedePI.ExecuteReader

                        Numero_Schede = 0
                        While Db_SchedePI.Read
                            St_Schede = Db_SchedePI("Codice")
                            Numero_Schede += 1

                            'cerca i bottoni delle schede e inserisce in tabella

                            COM_Bottoni = "select * from Tab_Bottoni where IDBottoni='B_inma' and IDSchede = ? order by IDSchede, Titolo"

                            Dim DB_Bottoni As New OleDbCommand(COM_Bottoni, pconn)
                            ' The IDSchede value is passed as text, through CStr.
                            DB_Bottoni.Parameters.AddWithValue("@IDSchede", CStr(Db_SchedePI("idschede")))
                            Dim Control_Bt As OleDbDataReader = DB_Bottoni.ExecuteReader

                            While Control_Bt.Read

                                St_Bottoni = Control_Bt("Codice")

                                ' Concatenating with "" turns a DBNull Cadenza into an empty
                                ' string, so ControllaCadenza and the Select below always get a
                                ' String.
                                COM_St_Sottosis = "" & Control_Bt("Cadenza")
                                COM_Stampa_Periodicita = ControllaCadenza(COM_St_Sottosis)
                                ' TrovaNome is called only for non-null keys. A null key leaves
                                ' Nothing, which the INSERT later writes as "".
                                If Control_Bt("Ditta") IsNot DBNull.Value Then
                                    COM_St_Compo = TrovaNome("Tab_Ditte", Control_Bt("Ditta"))
                                Else
                                    COM_St_Compo = Nothing
                                End If
                                If Control_Bt("Procedura") IsNot DBNull.Value Then
                                    COM_Stampa = TrovaNome("Tab_Controllo", Control_Bt("Procedura"))
                                Else
                                    COM_Stampa = Nothing
                                End If
                                Dim COM_Em_Gg As String = Nothing
                                ' Select Case True takes the first case whose condition is true.
                                ' The two fixed cadences are copied as they stand, and any other
                                ' cadence goes to the numeric branch.
                                Select Case True
                                    Case COM_St_Sottosis = "A guasto"
                                        COM_Em_Gg = "A guasto"
                                    Case COM_St_Sottosis = "Quando occorre"
                                        COM_Em_Gg = "Quando occorre"
                                    Case Else
                                        ' Implicit conversion multiplies the row's Periodicita by
                                        ' the numeric text from ControllaCadenza, e.g. 2 and "30"
                                        ' give "60 giorni". A null Periodicita counts as 0.
                                        COM_Em_Gg = Val("" & Control_Bt("Periodicita")) * COM_Stampa_Periodicita
                                        COM_Em_Gg = COM_Em_Gg & " giorni"
                                End Select

                                Dim COM_Data_Scadenza As Date
                                ' DBNull.ToString gives "", and VB string comparison treats "" as
                                ' equal to Nothing. So a null or empty Scadenza falls back to
                                ' today's date, converted back from its text form.
                                If Control_Bt("Scadenza").ToString = Nothing Then
                                    COM_Data_Scadenza = DateTime.Today.ToString
                                Else
                                    COM_Data_Scadenza = Control_Bt("Scadenza")
                                End If
                                ' There are 18 columns and 18 placeholders, and the AddWithValue
                                ' calls below must follow exactly this column order.
                                St_Tabella = "INSERT INTO Stampa_Temp ([IDOpera],[IDFabbricato],[nsubsistema],[nomesubsistema],[ncompo],[nomecomponente],[nscheda],[NomeScheda],[IDBottoni],[NBottone],[titolo],[descrizione],[Procedura],[Ditta],[Periodicita],[Cadenza],[durata],[Scadenza]) " &
                                    "VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"

                                Try
                                    STcmd = New OleDbCommand(St_Tabella, pconn)
                                    With STcmd
                                        ' Every button row under a building's first subsystem
                                        ' carries IDOpera and IDFabbricato. Rows under later
                                        ' subsystems of the same building leave both columns as
                                        ' empty strings.
                                        If Numero_Subsis = 1 Then
                                            .Parameters.AddWithValue("@IDOpera", Imp_PI("IDOpera"))
                                            .Parameters.AddWithValue("@IDFabbricato", SottoSiste_PI("IDFabbricato"))
                                        Else
                                            .Parameters.AddWithValue("@IDOpera", "")
                                            .Parameters.AddWithValue("@IDFabbricato", "")
                                        End If
                                        .Parameters.AddWithValue("@nsubsistema", St_Sottosis)
                                        .Parameters.AddWithValue("@nomesubsistema", SottoSiste_PI("NomeSubsistema"))
                                        .Parameters.AddWithValue("@ncompo", St_Compo)
                                        .Parameters.AddWithValue("@nomecomponente", Compo_PI("NomeComponente"))
                                        .Parameters.AddWithValue("@nscheda", St_Schede)
                                        .Parameters.AddWithValue("@NomeScheda", Db_SchedePI("NomeSchede"))
                                        .Parameters.AddWithValue("@IDBottoni", Control_Bt("IDBottoni"))
                                        ' The scheda code and the button code are joined with a
                                        ' slash, so scheda "S1" and button "B3" give "S1/B3".
                                        .Parameters.AddWithValue("@NBottone", St_Schede & "/" & St_Bottoni)
                                        .Parameters.AddWithValue("@titolo", Control_Bt("Titolo"))

                                        ' The button's description is copied only when Ck_si_des
                                        ' is checked. Otherwise an empty string is stored.
                                        If Ck_si_des.Checked = True Then
                                            .Parameters.AddWithValue("@descrizione", Control_Bt("Descrizione"))
                                        Else
                                            .Parameters.AddWithValue("@descrizione", "")
                                        End If
                                        .Parameters.AddWithValue("@Procedura", If(COM_Stampa Is Nothing, "", COM_Stampa))
                                        .Parameters.AddWithValue("@Ditta", If(COM_St_Compo Is Nothing, "", COM_St_Compo))
                                        .Parameters.AddWithValue("@Periodicita", Control_Bt("Periodicita"))
                                        .Parameters.AddWithValue("@Cadenza", COM_Em_Gg)
                                        .Parameters.AddWithValue("@durata", Control_Bt("durata"))
                                        .Parameters.AddWithValue("@Scadenza", COM_Data_Scadenza)
                                        .ExecuteNonQuery()
                                    End With
                                    ' The bar steps after each successful insert. When it reaches
                                    ' Maximum it is set back to 1, so it keeps cycling however
                                    ' many rows are inserted.
                                    With ProgressBarStampe
                                        .PerformStep()
                                        If .Value = .Maximum Then
                                            .Value = 1
                                        End If
                                    End With
                                Catch ex As Exception
                                    ' A failed insert only shows its message and the loop carries
                                    ' on with the next button. In that case the progress bar does
                                    ' not step.
                                    MsgBox(ex.Message)
                                End Try
                                ' The flag is checked after every button. Before Exit Sub, all
                                ' five open readers are closed from the innermost outward, so none
                                ' is left open on pconn.
                                If Com_Esci_C = True Then
                                    Control_Bt.Close()
                                    Db_SchedePI.Close()
                                    Compo_PI.Close()
                                    SottoSiste_PI.Close()
                                    Imp_PI.Close()
                                    Exit Sub
                                End If
                            End While
                            ' Each reader is closed as soon as its loop ends, before the next
                            ' parent row opens a new reader of the same kind.
                            Control_Bt.Close()
                        End While
                        Db_SchedePI.Close()
                    End While
                End If
                Compo_PI.Close()
            End While
            SottoSiste_PI.Close()
        End While
        ' Closing the outer reader once every building has been processed releases the last reader
        ' still open on pconn.
        Imp_PI.Close()

    End Sub

End Class
