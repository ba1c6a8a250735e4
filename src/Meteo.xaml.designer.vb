'''<summary>
'''Classe Meteo.
'''</summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Meteo
    Inherits System.Windows.Controls.Page
    Implements System.Windows.Markup.IComponentConnector
    
    '''<summary>
    '''Campo grdTotale.
    '''</summary>
    Friend WithEvents grdTotale As System.Windows.Controls.Grid
    
    '''<summary>
    '''Campo imgMappa.
    '''</summary>
    Friend WithEvents imgMappa As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo grdParti.
    '''</summary>
    Friend WithEvents grdParti As System.Windows.Controls.Grid
    
    '''<summary>
    '''Campo grdNord.
    '''</summary>
    Friend WithEvents grdNord As System.Windows.Controls.Grid
    
    '''<summary>
    '''Campo aosta.
    '''</summary>
    Friend WithEvents aosta As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo verbania.
    '''</summary>
    Friend WithEvents verbania As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo torino.
    '''</summary>
    Friend WithEvents torino As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo alessandria.
    '''</summary>
    Friend WithEvents alessandria As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo cuneo.
    '''</summary>
    Friend WithEvents cuneo As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo pavia.
    '''</summary>
    Friend WithEvents pavia As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo milano.
    '''</summary>
    Friend WithEvents milano As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo sondrio.
    '''</summary>
    Friend WithEvents sondrio As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo mantova.
    '''</summary>
    Friend WithEvents mantova As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo trento.
    '''</summary>
    Friend WithEvents trento As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo bolzano.
    '''</summary>
    Friend WithEvents bolzano As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo udine.
    '''</summary>
    Friend WithEvents udine As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo belluno.
    '''</summary>
    Friend WithEvents belluno As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo vicenza.
    '''</summary>
    Friend WithEvents vicenza As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo rovigo.
    '''</summary>
    Friend WithEvents rovigo As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo imperia.
    '''</summary>
    Friend WithEvents imperia As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo genova.
    '''</summary>
    Friend WithEvents genova As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo la_spezia.
    '''</summary>
    Friend WithEvents la_spezia As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo piacenza.
    '''</summary>
    Friend WithEvents piacenza As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo modena.
    '''</summary>
    Friend WithEvents modena As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo ferrara.
    '''</summary>
    Friend WithEvents ferrara As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo rimini.
    '''</summary>
    Friend WithEvents rimini As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo grdCentro.
    '''</summary>
    Friend WithEvents grdCentro As System.Windows.Controls.Grid
    
    '''<summary>
    '''Campo lucca.
    '''</summary>
    Friend WithEvents lucca As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo grosseto.
    '''</summary>
    Friend WithEvents grosseto As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo firenze.
    '''</summary>
    Friend WithEvents firenze As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo livorno.
    '''</summary>
    Friend WithEvents livorno As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo pesaro.
    '''</summary>
    Friend WithEvents pesaro As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo ascoli_piceno.
    '''</summary>
    Friend WithEvents ascoli_piceno As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo perugia.
    '''</summary>
    Friend WithEvents perugia As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo rieti.
    '''</summary>
    Friend WithEvents rieti As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo roma.
    '''</summary>
    Friend WithEvents roma As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo viterbo.
    '''</summary>
    Friend WithEvents viterbo As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo latina.
    '''</summary>
    Friend WithEvents latina As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo teramo.
    '''</summary>
    Friend WithEvents teramo As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo chieti.
    '''</summary>
    Friend WithEvents chieti As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo isernia.
    '''</summary>
    Friend WithEvents isernia As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo grdSud.
    '''</summary>
    Friend WithEvents grdSud As System.Windows.Controls.Grid
    
    '''<summary>
    '''Campo caserta.
    '''</summary>
    Friend WithEvents caserta As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo avellino.
    '''</summary>
    Friend WithEvents avellino As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo salerno.
    '''</summary>
    Friend WithEvents salerno As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo napoli.
    '''</summary>
    Friend WithEvents napoli As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo foggia.
    '''</summary>
    Friend WithEvents foggia As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo bari.
    '''</summary>
    Friend WithEvents bari As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo lecce.
    '''</summary>
    Friend WithEvents lecce As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo potenza.
    '''</summary>
    Friend WithEvents potenza As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo matera.
    '''</summary>
    Friend WithEvents matera As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo cosenza.
    '''</summary>
    Friend WithEvents cosenza As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo catanzaro.
    '''</summary>
    Friend WithEvents catanzaro As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo reggiocalabria.
    '''</summary>
    Friend WithEvents reggiocalabria As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo grdIsole.
    '''</summary>
    Friend WithEvents grdIsole As System.Windows.Controls.Grid
    
    '''<summary>
    '''Campo trapani.
    '''</summary>
    Friend WithEvents trapani As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo ragusa.
    '''</summary>
    Friend WithEvents ragusa As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo messina.
    '''</summary>
    Friend WithEvents messina As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo caltanissetta.
    '''</summary>
    Friend WithEvents caltanissetta As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo olbia.
    '''</summary>
    Friend WithEvents olbia As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo oristano.
    '''</summary>
    Friend WithEvents oristano As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo cagliari.
    '''</summary>
    Friend WithEvents cagliari As System.Windows.Controls.Image
    
    '''<summary>
    '''Campo grdGiorno.
    '''</summary>
    Friend WithEvents grdGiorno As System.Windows.Controls.Grid
    
    '''<summary>
    '''Campo lblOggi.
    '''</summary>
    Friend WithEvents lblOggi As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''Campo grdNuvola.
    '''</summary>
    Friend WithEvents grdNuvola As System.Windows.Controls.Grid
    
    '''<summary>
    '''Campo contenitorenuvola.
    '''</summary>
    Friend WithEvents contenitorenuvola As System.Windows.Controls.Grid
    
    '''<summary>
    '''Campo nuvola.
    '''</summary>
    Friend WithEvents nuvola As System.Windows.Shapes.Path
    
    '''<summary>
    '''Campo contenitore_cerchio.
    '''</summary>
    Friend WithEvents contenitore_cerchio As System.Windows.Controls.Grid
    
    '''<summary>
    '''Campo cerchio1.
    '''</summary>
    Friend WithEvents cerchio1 As System.Windows.Shapes.Ellipse
    
    '''<summary>
    '''Campo freccia1.
    '''</summary>
    Friend WithEvents freccia1 As System.Windows.Shapes.Path
    
    '''<summary>
    '''Campo freccia2.
    '''</summary>
    Friend WithEvents freccia2 As System.Windows.Shapes.Path
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/IO Promo 3 Viewer;component/meteo.xaml", System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.grdTotale = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 2) Then
            Me.imgMappa = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 3) Then
            Me.grdParti = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 4) Then
            Me.grdNord = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 5) Then
            Me.aosta = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 6) Then
            Me.verbania = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 7) Then
            Me.torino = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 8) Then
            Me.alessandria = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 9) Then
            Me.cuneo = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 10) Then
            Me.pavia = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 11) Then
            Me.milano = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 12) Then
            Me.sondrio = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 13) Then
            Me.mantova = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 14) Then
            Me.trento = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 15) Then
            Me.bolzano = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 16) Then
            Me.udine = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 17) Then
            Me.belluno = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 18) Then
            Me.vicenza = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 19) Then
            Me.rovigo = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 20) Then
            Me.imperia = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 21) Then
            Me.genova = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 22) Then
            Me.la_spezia = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 23) Then
            Me.piacenza = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 24) Then
            Me.modena = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 25) Then
            Me.ferrara = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 26) Then
            Me.rimini = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 27) Then
            Me.grdCentro = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 28) Then
            Me.lucca = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 29) Then
            Me.grosseto = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 30) Then
            Me.firenze = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 31) Then
            Me.livorno = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 32) Then
            Me.pesaro = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 33) Then
            Me.ascoli_piceno = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 34) Then
            Me.perugia = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 35) Then
            Me.rieti = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 36) Then
            Me.roma = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 37) Then
            Me.viterbo = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 38) Then
            Me.latina = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 39) Then
            Me.teramo = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 40) Then
            Me.chieti = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 41) Then
            Me.isernia = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 42) Then
            Me.grdSud = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 43) Then
            Me.caserta = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 44) Then
            Me.avellino = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 45) Then
            Me.salerno = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 46) Then
            Me.napoli = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 47) Then
            Me.foggia = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 48) Then
            Me.bari = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 49) Then
            Me.lecce = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 50) Then
            Me.potenza = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 51) Then
            Me.matera = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 52) Then
            Me.cosenza = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 53) Then
            Me.catanzaro = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 54) Then
            Me.reggiocalabria = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 55) Then
            Me.grdIsole = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 56) Then
            Me.trapani = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 57) Then
            Me.ragusa = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 58) Then
            Me.messina = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 59) Then
            Me.caltanissetta = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 60) Then
            Me.olbia = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 61) Then
            Me.oristano = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 62) Then
            Me.cagliari = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 63) Then
            Me.grdGiorno = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 64) Then
            Me.lblOggi = CType(target,System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 65) Then
            Me.grdNuvola = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 66) Then
            Me.contenitorenuvola = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 67) Then
            Me.nuvola = CType(target,System.Windows.Shapes.Path)
            Return
        End If
        If (connectionId = 68) Then
            Me.contenitore_cerchio = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 69) Then
            Me.cerchio1 = CType(target,System.Windows.Shapes.Ellipse)
            Return
        End If
        If (connectionId = 70) Then
            Me.freccia1 = CType(target,System.Windows.Shapes.Path)
            Return
        End If
        If (connectionId = 71) Then
            Me.freccia2 = CType(target,System.Windows.Shapes.Path)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
