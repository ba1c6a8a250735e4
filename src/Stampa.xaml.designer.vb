Partial Public Class Stampa
    Inherits System.Windows.Window
    
    '''<summary>
    '''grdBlocco name field.
    '''</summary>
    Friend WithEvents grdBlocco As System.Windows.Controls.Grid
    
    '''<summary>
    '''grdFondo name field.
    '''</summary>
    Friend WithEvents grdFondo As System.Windows.Controls.Grid
    
    '''<summary>
    '''bloccodestro1 name field.
    '''</summary>
    Friend WithEvents bloccodestro1 As System.Windows.Shapes.Rectangle
    
    '''<summary>
    '''bloccosinistro1 name field.
    '''</summary>
    Friend WithEvents bloccosinistro1 As System.Windows.Shapes.Path
    
    '''<summary>
    '''bloccosinistro_Copy1 name field.
    '''</summary>
    Friend WithEvents bloccosinistro_Copy1 As System.Windows.Shapes.Path
    
    '''<summary>
    '''bloccosinistro_Copy2 name field.
    '''</summary>
    Friend WithEvents bloccosinistro_Copy2 As System.Windows.Shapes.Path
    
    '''<summary>
    '''bloccosinistro_Copy3 name field.
    '''</summary>
    Friend WithEvents bloccosinistro_Copy3 As System.Windows.Shapes.Path
    
    '''<summary>
    '''bloccoautomatico1 name field.
    '''</summary>
    Friend WithEvents bloccoautomatico1 As System.Windows.Controls.Grid
    
    '''<summary>
    '''quadratiop1 name field.
    '''</summary>
    Friend WithEvents quadratiop1 As System.Windows.Controls.Grid
    
    '''<summary>
    '''txtNome name field.
    '''</summary>
    Friend WithEvents txtNome As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''linea1 name field.
    '''</summary>
    Friend WithEvents linea1 As System.Windows.Shapes.Rectangle
    
    '''<summary>
    '''bloccomanuale1 name field.
    '''</summary>
    Friend WithEvents bloccomanuale1 As System.Windows.Controls.Grid
    
    '''<summary>
    '''_600x1 name field.
    '''</summary>
    Friend WithEvents _600x1 As System.Windows.Controls.Image
    
End Class
