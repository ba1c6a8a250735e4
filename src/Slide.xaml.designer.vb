Partial Public Class Slide
    Inherits System.Windows.Controls.Page
    
    '''<summary>
    '''grdGrid name field.
    '''</summary>
    Friend WithEvents grdGrid As System.Windows.Controls.Grid
    
    '''<summary>
    '''imgSlide2 name field.
    '''</summary>
    Friend WithEvents imgSlide2 As System.Windows.Controls.Image
    
    '''<summary>
    '''imgSlide name field.
    '''</summary>
    Friend WithEvents imgSlide As System.Windows.Controls.Image
    
    '''<summary>
    '''imgLogo name field.
    '''</summary>
    Friend WithEvents imgLogo As System.Windows.Controls.Image
End Class
