''' <summary>
''' Main shows a new frmCerca modally and disposes of it once ShowDialog returns. The three
''' properties read and write MyExten, MiaCaption and MyFile directly, with no checks on the values.
''' </summary>
Public Class ClassCerca
    Public Sub Main()
        Dim mfrmCerca As New frmCerca
        mfrmCerca.ShowDialog()
        mfrmCerca.Dispose()
    End Sub
    Public Property DefaultExt() As String
        Get
            Return MyExten
        End Get
        Set(ByVal value As String)
            MyExten = value
        End Set
    End Property
    Public Property DefaultCaption() As String
        Get
            Return MiaCaption
        End Get
        Set(ByVal value As String)
            MiaCaption = value
        End Set
    End Property
    Public Property MioFile() As String
        Get
            Return MyFile
        End Get
        Set(ByVal value As String)
            MyFile = value
        End Set
    End Property
End Class
