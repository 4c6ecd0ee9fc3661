Imports System.Reflection
Imports MaintPro

' Le form di Mono vivono su un solo thread: i test non girano in parallelo.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Every test here uses the default form instances of My.Forms, so MDIMaint is the same object the
''' application itself shows as its main window.
''' </summary>
Public Class AvvioTests

    <Fact>
    Public Sub LAvvioFaDiMDIMaintLaFinestraPrincipale()
        Dim app As New MaintPro.My.MyApplication()
        Dim tipo = GetType(MaintPro.My.MyApplication)
        ' OnCreateMainForm and MainForm are non-public members of the generated MyApplication, so
        ' both are reached by reflection. MainForm is read only after the invoke, because that
        ' call is what assigns it.
        tipo.GetMethod("OnCreateMainForm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(app, Nothing)
        Dim principale As Form = tipo.GetProperty("MainForm", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(app)

        Assert.Same(MaintPro.My.MyProject.Forms.MDIMaint, principale)
        Assert.True(principale.IsMdiContainer)
        principale.Show()
        Assert.False(MaintPro.My.MyProject.Forms.MDIMaint.TSProgressBar.Visible)
        principale.Close()
    End Sub

    <Fact>
    Public Sub InformazioniMostraTitoloEVersione()
        Dim principale = MaintPro.My.MyProject.Forms.MDIMaint
        principale.Show()
        Dim about As frmAbout = Nothing
        ' The about box is checked from timer ticks because the menu click does not return while
        ' the box is open. Each tick looks for it among the open forms, and closing it from the
        ' tick is what lets the click return.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   about = Application.OpenForms.OfType(Of frmAbout)().FirstOrDefault()
                                   If about IsNot Nothing Then
                                       timer.Stop()
                                       Assert.Equal("MaintPro", about.lblTitle.Text)
                                       Assert.Equal("Versione: 1.0.0.0", about.lblVersion.Text)
                                       Assert.Contains("D.P.R. n°207 del 05/10/2010", about.lblDescription.Text)
                                       about.Close()
                                   End If
                               End Sub
        timer.Start()
        principale.MenuInformazioni.PerformClick()
        ' about is still Nothing here only if no tick ever found the form, so this also fails when
        ' the menu opened nothing.
        Assert.NotNull(about)
        principale.Close()
    End Sub

End Class
