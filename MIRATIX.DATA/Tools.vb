Namespace Global.MIRATIX.FRAMEWORK

    Public Class Tools

        ''' <summary>
        ''' The digits of a code, e.g. "ERR-0104" gives "0104", so that it fits its number column.
        ''' </summary>
        Public Shared Function Num(ByVal codigo As String) As String
            Return New String(If(codigo, String.Empty).Where(Function(c) Char.IsDigit(c)).ToArray())
        End Function

    End Class

End Namespace
