''' <summary>
''' Available signing providers.
''' </summary>
Public Enum Providers As Integer
    PKCS7 = 0
    XMLDSIG = 1
End Enum
