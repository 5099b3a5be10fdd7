Namespace Global.LORVAVEX.PROCNASA

    ''' <summary>
    ''' Session-wide values that the program using the library sets.
    ''' </summary>
    Public Class [GLOBAL]

        ''' <summary>The signed-in user.</summary>
        Public Shared Property gUsuario As New CLS_Usuario

    End Class

End Namespace
