''' <summary>
''' The name this helper gives the products' string cipher, Obsaza.Utility.SimpleEncrypt.
''' </summary>
Public Class CRijndael
    Inherits Obsaza.Utility.SimpleEncrypt
End Class
