Namespace Global.Funcion

    ''' <summary>
    ''' Declares no members, so it offers nothing to call.
    ''' </summary>
    Public Class Funcion
    End Class
End Namespace
