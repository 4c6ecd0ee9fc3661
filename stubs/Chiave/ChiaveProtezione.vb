' Stand-in for the protection key (the hardware device and its driver), which can't be had here.
' It always answers "no key connected": no version text and every bit False.
Public Class ChiaveProtezione

    ''' <summary>Legge la chiave collegata; senza dispositivo risponde sempre False.</summary>
    Public Shared Function Leggi(ByRef versione As String, ByRef utente As Boolean, ByRef supervisore As Boolean,
                                 ByRef avanzata As Boolean, ByRef prova As Boolean) As Boolean
        versione = ""
        utente = False
        supervisore = False
        avanzata = False
        prova = False
        Return False
    End Function

End Class
