Option Strict On
Option Explicit On


Partial Public Class GenerateImage

    '''<summary>
    '''PDF417Barcode1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PDF417Barcode1 As Global.IDAutomation.PDF417ServerControl.PDF417Barcode

End Class
