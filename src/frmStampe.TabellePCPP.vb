' Fills the Stampa_Temp table with the rows for two printed reports by walking nested OleDb
' readers over the shared connection pconn. Crea_Tabella_PC goes down from Fabbricati through
' Subsistemi, Componenti and Schede to the Tab_Bottoni rows of kind B_cont, and writes one row per
' control together with the B_diag title and description of its scheda. Crea_Tabella_PP goes from
' Tab_CL_Requisiti through Des_componenti to the owning component and subsystem, writes one row
' per requirement and, when Ck_sp_co is checked, one row per control linked through Tab_Con_RP.
' Both begin with PulisciTabelle, reuse the form field STcmd for every INSERT, advance
' ProgressBarStampe after each insert, and test Com_Esci_C after each one to close every open
' reader and leave early.
Imports System.Data.OleDb
Imports Microsoft.VisualBasic

Partial Public Class frmStampe
    Inherits System.Windows.Forms.Form
#Region " Codice generato da Progettazione Windows Form "
#End Region

#Region " Routine di Stampa "

    ''' <summary>
    ''' Each reader stays open while the next level is queried, so at the deepest point five readers
    ''' plus the diagnostic or control reader are open on pconn at once. Rows are inserted in the
    ''' nesting order of the queries: building by IDFabbricato, subsystem, component and scheda by
    ''' IDInserimento, and controls by IDSchede then Titolo.
    ''' </summary>
    Private Sub Crea_Tabella_PC()
        Dim T_Comando As String = Nothing
        Dim Str_TB As String = Nothing
        Dim Sottosistemi As String = Nothing
        Dim Componenti As String = Nothing
        Dim schede As String = Nothing
        Dim Cm_TB As String = Nothing
        Dim Ditta As String = Nothing
        Dim Procedura As String = Nothing
        Dim Cad As String = Nothing
        Dim Cod_Subs As String = Nothing
        Dim Cod_comp As String = Nothing
        Dim Cod_sche As String = Nothing
        Dim Cod_TbBot As String = Nothing
        Dim cadenza_def As String = Nothing
        Dim requisiti As String = Nothing
        Dim anomalie As String = Nothing

        Dim i, j, c As Integer
        Dim DiagT As String = Nothing

        ' Called before any reading or inserting, so whatever it does to the tables happens before
        ' the first INSERT below.
        PulisciTabelle()

        Sottosistemi = "select * from Fabbricati order by IDFabbricato"
        Dim Sc As OleDbCommand = New OleDbCommand(Sottosistemi, pconn)
        Dim ReadSC As OleDbDataReader = Sc.ExecuteReader
        Dim IDTabBot As Object
        While ReadSC.Read()
            ' Only subsystems with fl_st true and vuoto not equal to 3 are printed. The fixed text
            ' holds no building ID, so the ? placeholder is filled from the current Fabbricati
            ' row.
            Componenti = "select * from Subsistemi where idfabbricato=? and fl_st=true and vuoto<>3 order by IDInserimento"
            Dim Co As OleDbCommand = New OleDbCommand(Componenti, pconn)
            Co.Parameters.AddWithValue("@idfabbricato", ReadSC("IDFabbricato"))
            Dim ReadCO As OleDbDataReader = Co.ExecuteReader
            ' i counts the subsystems of the current building starting from 1, so the test i = 1
            ' further down picks out every row that belongs to the first listed subsystem of each
            ' building.
            i = 0
            While ReadCO.Read()
                Cod_Subs = ReadCO("Codice")
                i = i + 1
                schede = "select * from Componenti where IDSubsistema = ? and fl_st=true order by idinserimento"
                Dim Sh As OleDbCommand = New OleDbCommand(schede, pconn)
                Sh.Parameters.AddWithValue("@IDSubsistema", ReadCO("IDSubsistema"))
                Dim Readsh As OleDbDataReader = Sh.ExecuteReader
                j = 0
                ' When the subsystem has no printable component, the loop is skipped. Readsh is
                ' still closed after the If because the close sits outside it.
                If Readsh.HasRows Then
                    While Readsh.Read()
                        Cod_comp = Readsh("Codice")
                        j = j + 1
                        Cm_TB = "select * from Schede where IDComponente = ? and fl_st=true order by idinserimento"
                        Dim Cm As OleDbCommand = New OleDbCommand(Cm_TB, pconn)
                        Cm.Parameters.AddWithValue("@IDComponente", Readsh("IDComponente"))
                        Dim readcm As OleDbDataReader = Cm.ExecuteReader
                        c = 0
                        While readcm.Read()
                            Cod_sche = readcm("Codice")
                            c = c + 1
                            Dim TitoloT, DescrizioneT As String
                            TitoloT = Nothing
                            DescrizioneT = Nothing
                            ' Looks up the diagnostic entry of this scheda (IDBottoni B_diag).
                            ' TitoloT and DescrizioneT were reset to Nothing just above, so a
                            ' scheda without one writes empty diagnostic columns and never
                            ' inherits the values of the previous scheda.
                            DiagT = "select * from Tab_Bottoni where IDBottoni='B_diag' and IDSchede = ?"
                            Dim Tz As OleDbCommand = New OleDbCommand(DiagT, pconn)
                            Tz.Parameters.AddWithValue("@IDSchede", readcm("idschede"))
                            Dim ReadT As OleDbDataReader = Tz.ExecuteReader
                            If ReadT.HasRows Then
                                While ReadT.Read()
                                    TitoloT = ReadT("Titolo")
                                    ' With several B_diag rows, the last Titolo wins, and the
                                    ' description keeps the last value whose text is not empty.
                                    ' DBNull.ToString gives an empty string, so a null Descrizione
                                    ' never replaces an earlier one.
                                    If ReadT("Descrizione").ToString <> Nothing Then
                                        DescrizioneT = ReadT("Descrizione")
                                    End If
                                End While
                            End If
                            ' ReadT is closed before the control query below opens its own reader
                            ' for the same scheda.
                            ReadT.Close()

                            ' Each B_cont row of the scheda becomes one Stampa_Temp row.
                            str_tb = "select * from Tab_Bottoni where IDBottoni='B_cont' and IDSchede = ? order by IDSchede, Titolo"
                            Dim Tb As OleDbCommand = New OleDbCommand(str_tb, pconn)
                            Tb.Parameters.AddWithValue("@IDSchede", readcm("idschede"))
                            Dim Readtb As OleDbDataReader = Tb.ExecuteReader
                            While Readtb.Read()
                                Cod_TbBot = Readtb("Codice")
                                ' This outer Try catches errors from the cadence, name and total
                                ' lookups. The inner Try further down covers only the INSERT.
                                ' Either way the message is shown and the loop moves on to the
                                ' next control.
                                Try
                                    ' Concatenating with "" turns a DBNull Cadenza into an empty
                                    ' String. Both the Select Case below and ControllaCadenza
                                    ' therefore always receive a String.
                                    Cad = "" & Readtb("Cadenza")
                                    cadenza_def = ControllaCadenza(Cad)
                                    ' A null Ditta is not passed to TrovaNome and prints as an
                                    ' empty string. A non-null value is passed as it is read.
                                    If Readtb("Ditta") IsNot DBNull.Value Then
                                        Ditta = TrovaNome("Tab_Ditte", Readtb("Ditta"))
                                    Else
                                        Ditta = ""
                                    End If

                                    ' Unlike Ditta, the Procedura key is passed to TrovaNome as a
                                    ' String, through concatenation.
                                    If Readtb("Procedura") IsNot DBNull.Value Then
                                        Procedura = TrovaNome("Tab_Controllo", "" & Readtb("Procedura"))
                                    Else
                                        Procedura = ""
                                    End If
                                    ' The same idtabbot key feeds two CreaTotale calls, one
                                    ' against Tab_Con_RP for requisiti and one against Tab_Con_AN
                                    ' for anomalie. Both results go to the Requisiti and Anomalie
                                    ' columns.
                                    IDTabBot = Readtb("idtabbot")
                                    requisiti = CreaTotale("Tab_Con_RP", IDTabBot)
                                    anomalie = CreaTotale("Tab_Con_AN", IDTabBot)
                                    Dim Cad_Stampa As String = Nothing
                                    ' The two non-periodic cadences are printed word for word. Any
                                    ' other text, including an empty one, goes through the numeric
                                    ' branch.
                                    Select Case Cad

                                        Case "A guasto"
                                            Cad_Stampa = "A guasto"

                                        Case "Quando occorre"
                                            Cad_Stampa = "Quando occorre"

                                        Case Else
                                            ' Periodicita is multiplied by the string factor from
                                            ' ControllaCadenza through late-bound conversion. For
                                            ' example, Periodicita 2 and factor "30" give "60
                                            ' giorni". A null Periodicita counts as 0.
                                            Cad_Stampa = Val("" & Readtb("Periodicita")) * cadenza_def
                                            Cad_Stampa &= " giorni"
                                    End Select
                                    Dim Scadenza As Date
                                    ' A DBNull or empty Scadenza falls back to today. The date is
                                    ' turned into text and converted back to Date by late binding
                                    ' when it is assigned.
                                    If Readtb("Scadenza").ToString = Nothing Then
                                        Scadenza = Date.Today.ToString
                                    Else
                                        Scadenza = Readtb("Scadenza")
                                    End If
                                    ' The 22 ? placeholders are bound by position, so the
                                    ' AddWithValue calls below must stay in exactly this column
                                    ' order. The parameter names are only labels for OleDb.
                                    T_Comando = "INSERT INTO Stampa_Temp ([IDOpera],[IDFabbricato],[nsubsistema],[nomesubsistema],[ncompo],[nomecomponente],[nscheda],[NomeScheda]" & _
                                                ",[IDBottoni],[NBottone],[titolo],[descrizione],[Procedura],[Ditta],[Periodicita],[Requisiti],[Anomalie],[Diagnostica_T],[Diagnostica_D]" & _
                                                ",[Cadenza],[durata],[Scadenza]) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                    Try
                                        STcmd = New OleDbCommand(T_Comando, pconn)
                                        With STcmd
                                            ' Rows under the first subsystem of a building carry
                                            ' IDOpera and IDFabbricato. Rows under later
                                            ' subsystems get empty strings, so the building data
                                            ' shows once per building group. IDFabbricato is taken
                                            ' from ReadCO, which equals the Fabbricati value
                                            ' because of the subsystem filter.
                                            If i = 1 Then
                                                .Parameters.AddWithValue("@IDOpera", ReadSC("IDOpera"))
                                                .Parameters.AddWithValue("@IDFabbricato", ReadCO("IDFabbricato"))
                                            Else
                                                .Parameters.AddWithValue("@IDOpera", "")
                                                .Parameters.AddWithValue("@IDFabbricato", "")
                                            End If
                                            .Parameters.AddWithValue("@nsubsistema", Cod_Subs)
                                            .Parameters.AddWithValue("@nomesubsistema", ReadCO("NomeSubsistema"))
                                            .Parameters.AddWithValue("@ncompo", Cod_comp)
                                            .Parameters.AddWithValue("@nomecomponente", Readsh("NomeComponente"))
                                            .Parameters.AddWithValue("@nscheda", Cod_sche)
                                            .Parameters.AddWithValue("@NomeScheda", readcm("NomeSchede"))
                                            .Parameters.AddWithValue("@IDBottoni", Readtb("IDBottoni"))
                                            ' Builds the printed control number from the scheda
                                            ' code and the control code. For example, scheda "S2"
                                            ' and control "4" give "S2/4".
                                            .Parameters.AddWithValue("@NBottone", Cod_sche & "/" & Cod_TbBot)
                                            .Parameters.AddWithValue("@titolo", Readtb("Titolo"))
                                            ' The control description is copied only when
                                            ' Ck_sc_des is checked. Otherwise an empty string is
                                            ' stored, so the column is never left null.
                                            If Ck_sc_des.Checked = True Then
                                                .Parameters.AddWithValue("@descrizione", Readtb("Descrizione"))
                                            Else
                                                .Parameters.AddWithValue("@descrizione", "")
                                            End If

                                            ' Concatenating with "" stores an empty string instead
                                            ' of Nothing for missing lookups or diagnostics.
                                            .Parameters.AddWithValue("@Procedura", "" & Procedura)
                                            .Parameters.AddWithValue("@Ditta", "" & Ditta)
                                            .Parameters.AddWithValue("@Periodicita", Readtb("Periodicita"))
                                            .Parameters.AddWithValue("@Requisiti", "" & requisiti)
                                            .Parameters.AddWithValue("@Anomalie", "" & anomalie)
                                            .Parameters.AddWithValue("@Diagnostica_T", "" & TitoloT)
                                            .Parameters.AddWithValue("@Diagnostica_D", "" & DescrizioneT)
                                            .Parameters.AddWithValue("@Cadenza", Cad_Stampa)
                                            .Parameters.AddWithValue("@durata", Readtb("durata"))
                                            .Parameters.AddWithValue("@Scadenza", Scadenza)
                                            .ExecuteNonQuery()
                                        End With
                                        ' The bar steps once per inserted row and jumps back to 1
                                        ' on reaching Maximum, so it keeps cycling however many
                                        ' rows there are. For example, with Maximum 100, the step
                                        ' that reaches 100 sets it to 1.
                                        With ProgressBarStampe
                                            .PerformStep()
                                            If .Value = .Maximum Then .Value = 1
                                        End With
                                    Catch ex As Exception
                                        MsgBox(ex.Message)
                                    End Try
                                    ' Com_Esci_C is checked after every control row. When it is
                                    ' set, all five readers are closed from the innermost outwards
                                    ' before Exit Sub, so none is left open on pconn.
                                    If Com_Esci_C Then : Readtb.Close() : readcm.Close() : Readsh.Close() : ReadCO.Close() : ReadSC.Close() : Exit Sub : End If
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try
                            End While
                            ' Each reader is closed right after its own loop ends, innermost
                            ' first, before the outer reader moves to its next row.
                            Readtb.Close()
                        End While
                        readcm.Close()
                    End While
                End If
                Readsh.Close()
            End While
            ReadCO.Close()
        End While
        ReadSC.Close()
    End Sub
    ''' <summary>
    ''' Requirement report. It iterates requirement classes in Descrizione order and, for each
    ''' flagged requirement of that class, resolves its component and subsystem upward before
    ''' writing rows. The readers tr_rdr, Readtb, ReadCm and ReadSC stay open across the whole
    ''' nested walk.
    ''' </summary>
    Private Sub Crea_Tabella_PP()
        Dim T_Cmd As String = Nothing
        Dim T_Comando As String = Nothing
        Dim Classe_req As String = Nothing
        Dim Str_TB As String = Nothing
        Dim Sottosistemi As String = Nothing
        Dim Componenti As String = Nothing
        Dim schede As String = Nothing
        Dim Cm_TB As String = Nothing
        Dim Ditta As String = Nothing
        Dim Procedura As String = Nothing
        Dim Cad As String = Nothing
        Dim Cod_Subs As String = Nothing
        Dim Cod_comp As String = Nothing
        Dim Cod_sche As String = Nothing
        Dim Cod_TbBot As String = Nothing
        Dim cadenza_def As String = Nothing
        Dim IdRq As Integer

        ' PulisciTabelle runs here too before any row is written, as in Crea_Tabella_PC.
        PulisciTabelle()
        Classe_req = "select * from Tab_CL_Requisiti order by Descrizione"
        Dim tr_cmm As OleDbCommand = New OleDbCommand(Classe_req, pconn)
        Dim tr_rdr As OleDbDataReader = tr_cmm.ExecuteReader
        ' With no requirement classes, nothing is read or inserted. tr_rdr is closed only inside
        ' this If, so an empty result never reaches that Close.
        If tr_rdr.HasRows Then
            While tr_rdr.Read()
                IdRq = tr_rdr("ID_Req")
                ' Only Des_componenti rows with mm true are taken for this class, ordered by
                ' component and then by requirement code. The class is matched by ID_Req, but the
                ' class Descrizione is what gets printed.
                Str_TB = "select * from Des_componenti where classe_req=? and mm=true order by IDComponente, codice"
                Dim Tb As OleDbCommand = New OleDbCommand(Str_TB, pconn)
                Tb.Parameters.AddWithValue("@classe_req", IdRq)
                Dim Readtb As OleDbDataReader = Tb.ExecuteReader
                While Readtb.Read()
                    ' A requirement whose component has fl_st false yields no rows at all, since
                    ' the subsystem query and the inserts sit inside this reader's loop.
                    Componenti = "select * from Componenti where IDComponente = ? and fl_st=true"
                    Dim Cm As OleDbCommand = New OleDbCommand(Componenti, pconn)
                    Cm.Parameters.AddWithValue("@IDComponente", Readtb("IDComponente"))
                    Dim ReadCm As OleDbDataReader = Cm.ExecuteReader
                    If ReadCm.HasRows Then
                        While ReadCm.Read()
                            ' The subsystem filter matches the one in Crea_Tabella_PC (fl_st true
                            ' and vuoto not 3). A requirement under an excluded subsystem is
                            ' skipped together with its controls.
                            Sottosistemi = "select * from Subsistemi where IDSubsistema = ? and fl_st=true and vuoto<>3"
                            Dim Sc As OleDbCommand = New OleDbCommand(Sottosistemi, pconn)
                            Sc.Parameters.AddWithValue("@IDSubsistema", ReadCm("IDSubsistema"))
                            Dim ReadSC As OleDbDataReader = Sc.ExecuteReader
                            While ReadSC.Read()
                                Cod_Subs = ReadSC("Codice")
                                Cod_comp = ReadCm("Codice")
                                ' There are 11 positional placeholders, bound in the order of the
                                ' column list. The AddWithValue sequence below must keep that
                                ' order.
                                T_Cmd = "INSERT INTO Stampa_Temp ([IDFabbricato],[nsubsistema],[nomesubsistema],[ncompo],[nomecomponente],[classe_req],[Req_N],[Requisito_T]" & _
                                        ",[Requisito_D],[Livello_minimo],[Normativa]) VALUES (?,?,?,?,?,?,?,?,?,?,?)"
                                Try
                                    STcmd = New OleDbCommand(T_Cmd, pconn)
                                    With STcmd

                                        .Parameters.AddWithValue("@IDFabbricato", ReadSC("IDFabbricato"))
                                        .Parameters.AddWithValue("@nsubsistema", Cod_Subs)
                                        .Parameters.AddWithValue("@nomesubsistema", ReadSC("NomeSubsistema"))
                                        .Parameters.AddWithValue("@ncompo", Cod_comp)
                                        .Parameters.AddWithValue("@nomecomponente", ReadCm("NomeComponente"))
                                        ' classe_req receives the class Descrizione from the
                                        ' outermost reader, not the numeric ID_Req used for
                                        ' filtering.
                                        .Parameters.AddWithValue("@classe_req", tr_rdr("descrizione"))
                                        ' The requirement number joins the component code and the
                                        ' requirement code. For example, component "C1" and code
                                        ' "7" give "C1/7".
                                        .Parameters.AddWithValue("@Req_N", Cod_comp & "/" & Readtb("codice"))
                                        .Parameters.AddWithValue("@Requisito_T", Readtb("titolo"))
                                        ' Each of the three optional requirement fields
                                        ' (description, minimum levels, standard) is filled only
                                        ' when its checkbox is ticked, and otherwise gets an empty
                                        ' string.
                                        If Ck_sp_rq_des.Checked = True Then
                                            .Parameters.AddWithValue("@Requisito_D", Readtb("descrizione"))
                                        Else
                                            .Parameters.AddWithValue("@Requisito_D", "")
                                        End If
                                        If Ck_sp_rq_pre.Checked = True Then
                                            .Parameters.AddWithValue("@Livello_minimo", Readtb("livelli_minimi"))
                                        Else
                                            .Parameters.AddWithValue("@Livello_minimo", "")
                                        End If
                                        If Ck_sp_rq_nor.Checked = True Then
                                            .Parameters.AddWithValue("@Normativa", Readtb("normativa"))
                                        Else
                                            .Parameters.AddWithValue("@Normativa", "")
                                        End If

                                        .ExecuteNonQuery()
                                    End With
                                    With ProgressBarStampe
                                        .PerformStep()
                                        If .Value = .Maximum Then .Value = 1
                                    End With
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try
                                ' The exit flag is checked after the requirement row and before
                                ' its controls are written. When it is set, the four open readers
                                ' are closed innermost first.
                                If Com_Esci_C Then : ReadSC.Close() : ReadCm.Close() : Readtb.Close() : tr_rdr.Close() : Exit Sub : End If


                                ' Only when Ck_sp_co is checked does each requirement expand into
                                ' its linked controls. These follow the requirement row directly,
                                ' in Tab_Con_RP order by IDTabBot.
                                If Ck_sp_co.Checked = True Then

                                    ' Tab_Con_RP links requirements to controls. Rows are matched
                                    ' on KeyID against the requirement's PrimaryKey, and each
                                    ' link's idtabbot selects the control in Tab_Bottoni.
                                    T_Comando = "select * from Tab_Con_RP where KeyID=? " & "order by IDTabBot"
                                    Dim Tbo As OleDbCommand = New OleDbCommand(T_Comando, pconn)
                                    Tbo.Parameters.AddWithValue("@KeyID", Readtb("PrimaryKey"))
                                    Dim ReadTz As OleDbDataReader = Tbo.ExecuteReader
                                    If ReadTz.HasRows Then
                                        While ReadTz.Read()
                                            ' Unlike Crea_Tabella_PC, there is no IDBottoni filter
                                            ' here, so whatever Tab_Bottoni row the link points to
                                            ' is printed.
                                            schede = "select * from Tab_Bottoni where IDTabBot=? " & "order by IDSchede, codice"
                                            Dim Sch As OleDbCommand = New OleDbCommand(schede, pconn)
                                            Sch.Parameters.AddWithValue("@IDTabBot", ReadTz("idtabbot"))
                                            Dim Readsh As OleDbDataReader = Sch.ExecuteReader
                                            While Readsh.Read()
                                                ' The control is printed only if its scheda has
                                                ' fl_st true. Otherwise the link produces no row.
                                                Cm_TB = "select * from Schede where IDSchede = ? and fl_st=true"
                                                Dim Cmm As OleDbCommand = New OleDbCommand(Cm_TB, pconn)
                                                Cmm.Parameters.AddWithValue("@IDSchede", Readsh("idschede"))
                                                Dim readcm2 As OleDbDataReader = Cmm.ExecuteReader
                                                While readcm2.Read()
                                                    Cod_sche = readcm2("Codice")
                                                    Cod_TbBot = Readsh("Codice")
                                                    ' Same cadence handling as in Crea_Tabella_PC, but
                                                    ' these lookups sit outside any Try. An exception
                                                    ' from ControllaCadenza or TrovaNome here leaves the
                                                    ' method without being caught inside it.
                                                    Cad = "" & Readsh("Cadenza")
                                                    cadenza_def = ControllaCadenza(Cad)
                                                    If Readsh("Ditta") IsNot DBNull.Value Then
                                                        Ditta = TrovaNome("Tab_Ditte", Readsh("Ditta"))
                                                    Else
                                                        Ditta = ""
                                                    End If

                                                    If Readsh("Procedura") IsNot DBNull.Value Then
                                                        Procedura = TrovaNome("Tab_Controllo", "" & Readsh("Procedura"))
                                                    Else
                                                        Procedura = ""
                                                    End If

                                                    Dim Cad_Stampa As String = Nothing
                                                    ' Same rule as in Crea_Tabella_PC: the two fixed
                                                    ' cadences are printed as they are, and anything
                                                    ' else becomes Periodicita times the
                                                    ' ControllaCadenza factor followed by " giorni".
                                                    Select Case Cad
                                                        Case "A guasto"
                                                            Cad_Stampa = "A guasto"

                                                        Case "Quando occorre"
                                                            Cad_Stampa = "Quando occorre"

                                                        Case Else
                                                            Cad_Stampa = Val("" & Readsh("Periodicita")) * cadenza_def
                                                            Cad_Stampa &= " giorni"
                                                    End Select

                                                    Dim Scadenza As Date
                                                    ' Only DBNull falls back to today here. A non-null
                                                    ' value, even one that is empty text, is converted
                                                    ' directly to Date.
                                                    If Readsh("Scadenza") Is DBNull.Value Then
                                                        Scadenza = Date.Today.ToString
                                                    Else
                                                        Scadenza = Readsh("Scadenza")
                                                    End If
                                                    ' There are 18 positional placeholders. These
                                                    ' control rows leave the requirement columns of
                                                    ' Stampa_Temp unset, and also the Requisiti,
                                                    ' Anomalie and diagnostic columns that
                                                    ' Crea_Tabella_PC fills.
                                                    T_Cmd = "INSERT INTO Stampa_Temp ([IDFabbricato],[nsubsistema],[nomesubsistema],[ncompo],[nomecomponente],[nscheda],[NomeScheda],[classe_req]" & _
                                                                   ",[IDBottoni],[NBottone],[titolo],[descrizione],[Procedura],[Ditta],[Periodicita],[Cadenza],[durata],[Scadenza]) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                                    Try
                                                        STcmd = New OleDbCommand(T_Cmd, pconn)
                                                        With STcmd
                                                            ' Building, subsystem and component values come from
                                                            ' the still-open outer readers, so each control row
                                                            ' repeats the context of the requirement it belongs
                                                            ' to.
                                                            .Parameters.AddWithValue("@IDFabbricato", ReadSC("IDFabbricato"))
                                                            .Parameters.AddWithValue("@nsubsistema", Cod_Subs)
                                                            .Parameters.AddWithValue("@nomesubsistema", ReadSC("NomeSubsistema"))
                                                            .Parameters.AddWithValue("@ncompo", Cod_comp)
                                                            .Parameters.AddWithValue("@nomecomponente", ReadCm("NomeComponente"))
                                                            .Parameters.AddWithValue("@nscheda", Cod_sche)
                                                            .Parameters.AddWithValue("@NomeScheda", readcm2("NomeSchede"))
                                                            ' The requirement class description is repeated on
                                                            ' each control row, next to the requirement that led
                                                            ' to it.
                                                            .Parameters.AddWithValue("@classe_req", tr_rdr("descrizione"))
                                                            .Parameters.AddWithValue("@IDBottoni", Readsh("IDBottoni"))
                                                            .Parameters.AddWithValue("@NBottone", Cod_sche & "/" & Cod_TbBot)
                                                            .Parameters.AddWithValue("@titolo", Readsh("Titolo"))
                                                            ' The control description is governed by its own
                                                            ' checkbox, Ck_sp_co_des, separate from the
                                                            ' requirement description box.
                                                            If Ck_sp_co_des.Checked = True Then
                                                                .Parameters.AddWithValue("@descrizione", Readsh("Descrizione"))
                                                            Else
                                                                .Parameters.AddWithValue("@descrizione", "")
                                                            End If


                                                            .Parameters.AddWithValue("@Procedura", "" & Procedura)
                                                            .Parameters.AddWithValue("@Ditta", "" & Ditta)
                                                            .Parameters.AddWithValue("@Periodicita", Readsh("Periodicita"))
                                                            .Parameters.AddWithValue("@Cadenza", Cad_Stampa)
                                                            .Parameters.AddWithValue("@durata", Readsh("durata"))
                                                            .Parameters.AddWithValue("@Scadenza", Scadenza)
                                                            .ExecuteNonQuery()
                                                        End With
                                                        With ProgressBarStampe
                                                            .PerformStep()
                                                            If .Value = .Maximum Then .Value = 1
                                                        End With
                                                    Catch ex As Exception
                                                        MsgBox(ex.Message)
                                                    End Try
                                                    ' At this depth seven readers are open. All of them
                                                    ' are closed, innermost first, before Exit Sub.
                                                    If Com_Esci_C Then : readcm2.Close() : Readsh.Close() : ReadTz.Close() : ReadSC.Close() : ReadCm.Close() : Readtb.Close() : tr_rdr.Close() : Exit Sub : End If

                                                End While
                                                ' The closes below unwind in reverse order of
                                                ' opening. Each one runs when its loop ends, before
                                                ' the enclosing reader advances.
                                                readcm2.Close()
                                            End While
                                            Readsh.Close()
                                        End While
                                    End If
                                    ReadTz.Close()

                                End If
                            End While
                            ReadSC.Close()
                        End While
                    End If
                    ReadCm.Close()

                End While
                Readtb.Close()

            End While
            ' Sits inside the HasRows branch, so tr_rdr is closed here only when at least one
            ' requirement class was read.
            tr_rdr.Close()
        End If
    End Sub
#End Region
End Class
