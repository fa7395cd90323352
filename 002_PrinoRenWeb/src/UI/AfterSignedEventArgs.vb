Imports System


Namespace UI


    ''' <summary>
    ''' Event arguments for the AfterSigned event.
    ''' </summary>
    Public Class AfterSignedEventArgs
        Inherits EventArgs

    End Class
End Namespace
