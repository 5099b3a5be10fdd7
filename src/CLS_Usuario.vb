Namespace Global.LORVAVEX.PROCNASA

    Public Class CLS_Usuario

        ''' <summary>
        ''' The example sets this to "ADM" through [GLOBAL].gUsuario before it builds the data
        ''' layer.
        ''' </summary>
        Public Property Iniciales As String

    End Class

End Namespace
