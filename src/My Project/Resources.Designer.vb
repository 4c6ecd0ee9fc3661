Option Strict On
Option Explicit On

Namespace My.Resources

    'Classe di risorse fortemente tipizzata per le immagini del programma.
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("MaintPro.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        ''' <summary>Immagine btndel (segnaposto vuoto).</summary>
        Friend ReadOnly Property btndel() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("btndel", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>Immagine check (segnaposto vuoto).</summary>
        Friend ReadOnly Property check() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("check", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>Immagine compo (segnaposto vuoto).</summary>
        Friend ReadOnly Property compo() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("compo", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>Immagine comprimi (segnaposto vuoto).</summary>
        Friend ReadOnly Property comprimi() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("comprimi", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>Immagine esci_w (segnaposto vuoto).</summary>
        Friend ReadOnly Property esci_w() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("esci_w", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>Immagine espandi (segnaposto vuoto).</summary>
        Friend ReadOnly Property espandi() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("espandi", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>Immagine fabbricati (segnaposto vuoto).</summary>
        Friend ReadOnly Property fabbricati() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fabbricati", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>Immagine giu_w (segnaposto vuoto).</summary>
        Friend ReadOnly Property giu_w() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("giu_w", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>Immagine go (segnaposto vuoto).</summary>
        Friend ReadOnly Property go() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("go", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>Immagine goarchi (segnaposto vuoto).</summary>
        Friend ReadOnly Property goarchi() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("goarchi", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>Immagine imma (segnaposto vuoto).</summary>
        Friend ReadOnly Property imma() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("imma", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>Immagine recadd (segnaposto vuoto).</summary>
        Friend ReadOnly Property recadd() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("recadd", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>Immagine scheda (segnaposto vuoto).</summary>
        Friend ReadOnly Property scheda() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("scheda", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>Immagine stop_ico (segnaposto vuoto).</summary>
        Friend ReadOnly Property stop_ico() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("stop_ico", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>Immagine strutture (segnaposto vuoto).</summary>
        Friend ReadOnly Property strutture() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("strutture", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>Immagine strutture_arc (segnaposto vuoto).</summary>
        Friend ReadOnly Property strutture_arc() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("strutture_arc", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>Immagine strutture_arc_no (segnaposto vuoto).</summary>
        Friend ReadOnly Property strutture_arc_no() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("strutture_arc_no", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>Immagine strutture_no (segnaposto vuoto).</summary>
        Friend ReadOnly Property strutture_no() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("strutture_no", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>Immagine su_w (segnaposto vuoto).</summary>
        Friend ReadOnly Property su_w() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("su_w", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>Immagine subsistema (segnaposto vuoto).</summary>
        Friend ReadOnly Property subsistema() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("subsistema", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>Immagine trova_W (segnaposto vuoto).</summary>
        Friend ReadOnly Property trova_W() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("trova_W", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
