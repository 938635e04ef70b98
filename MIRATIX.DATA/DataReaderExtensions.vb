Imports System.Runtime.CompilerServices

Namespace Global.MIRATIX.FRAMEWORK

    ''' <summary>
    ''' Column reads that turn NULL into an empty value.
    ''' </summary>
    Public Module DataReaderExtensions

        ''' <summary>
        ''' The column's value as text, or "" when it is NULL.
        ''' </summary>
        <Extension()>
        Public Function ReadNullAsEmptyString(ByVal reader As IDataReader, ByVal columna As String) As String
            Dim valor = reader(columna)
            Return If(IsDBNull(valor), String.Empty, valor.ToString())
        End Function

        ''' <summary>
        ''' The column's date, or Nothing (no date) when it is NULL.
        ''' </summary>
        <Extension()>
        Public Function ReadNullAsEmptyDate(ByVal reader As IDataReader, ByVal columna As String) As Date?
            Dim valor = reader(columna)
            Return If(IsDBNull(valor), New Date?(), CDate(valor))
        End Function

        ''' <summary>
        ''' The column's number, or zero when it is NULL.
        ''' </summary>
        <Extension()>
        Public Function ReadNullAsNumeric(ByVal reader As IDataReader, ByVal columna As String) As Decimal
            Dim valor = reader(columna)
            Return If(IsDBNull(valor), 0D, Convert.ToDecimal(valor))
        End Function

    End Module

End Namespace
