Imports System.Reflection
Imports MaintPro

''' <summary>
''' Aiuti comuni ai test: la finestra principale come la apre il programma, un progetto nuovo fatto
''' con Progetto > Nuovo, e i messaggi a video (chiusi da un timer, con il loro testo raccolto).
''' </summary>
Public Module Aiuti

    Public Function Principale() As MDIMaint
        Dim finestra = MaintPro.My.MyProject.Forms.MDIMaint
        If Not finestra.Visible Then finestra.Show()
        Return finestra
    End Function

    ''' <summary>Crea e apre un progetto nuovo in una cartella temporanea; ne restituisce il file.</summary>
    Public Function NuovoProgettoDiProva() As String
        Dim cartella = IO.Path.Combine(IO.Path.GetTempPath(), "maintpro-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(cartella)
        Dim file = IO.Path.Combine(cartella, "prova.mnp")
        Principale().NuovoProgetto(file)
        Return file
    End Function

    ''' <summary>
    ''' Esegue l'azione; ogni finestra di messaggio che compare viene chiusa con la risposta data e
    ''' il suo testo finisce nella lista restituita.
    ''' </summary>
    Public Function Messaggi(ByVal azione As Action, Optional ByVal risposta As DialogResult = DialogResult.OK) As List(Of String)
        Dim testi As New List(Of String)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                                       If f.GetType().Name = "MessageBoxForm" AndAlso f.Visible Then
                                           testi.Add(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                                           f.DialogResult = risposta
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Try
            azione()
        Finally
            timer.Dispose()
        End Try
        Return testi
    End Function

    ''' <summary>Un valore letto dal file di un database, con una connessione a parte.</summary>
    Public Function Valore(ByVal file As String, ByVal sql As String) As Object
        Using conn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & file)
            conn.Open()
            Using cmd = conn.CreateCommand()
                cmd.CommandText = sql
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>Esegue le istruzioni SQL sul file di un database, con una connessione a parte.</summary>
    Public Sub Esegui(ByVal file As String, ByVal ParamArray sql() As String)
        Using conn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & file)
            conn.Open()
            For Each s In sql
                Using cmd = conn.CreateCommand()
                    cmd.CommandText = s
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

End Module
