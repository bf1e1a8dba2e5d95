''' <summary>
''' Names shared by the installer classes: ProductName is the product folder of the registry keys,
''' the shortcut name and the startup Run value.
''' </summary>
Public Module Common

    Public Const ProductName As String = "WinDIP Enterprise"

End Module
