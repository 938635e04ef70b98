Imports System.Globalization
Imports System.Xml

''' <summary>
''' The class works on an XmlTextWriter that the caller creates and positions, so each method writes
''' elements at the writer's current place and must close every element it opens.
''' </summary>
Public Class DocumentoXML

    ''' <summary>
    ''' Writes the debit note's cac:TaxTotal: the sum of its taxes and one TaxSubtotal for IGV,
    ''' and for ISC and other taxes when the note has them.
    ''' </summary>
    Public Sub CreateTaxTotalNotaDebito(ByRef writer As XmlTextWriter, ByVal EmisorBE As EmisorBE, ByVal NotaDebitoBE As NotaDebitoBE)

        ' Each total arrives as text. Monto reads a missing one as zero, so the sum below still
        ' holds for a note with no ISC or other taxes.
        Dim Igv As Decimal = Monto(NotaDebitoBE.TotalIgvNotaDebito)
        Dim Isc As Decimal = Monto(NotaDebitoBE.TotalIsc)
        Dim Otros As Decimal = Monto(NotaDebitoBE.TotalOtrosTributos)

        writer.WriteStartElement("cac:TaxTotal")
        ' The sum of the three taxes. For example, IGV 18.00, ISC 0 and other taxes 2.50 give
        ' "20.50".
        WriteMonto(writer, "cbc:TaxAmount", NotaDebitoBE.CodMonedaNotaDebito, Igv + Isc + Otros)

        ' The IGV subtotal is written every time, even at zero, and it is the only one given a
        ' percent.
        TaxSubtotal(writer, NotaDebitoBE, Igv, NotaDebitoBE.PorcIgvNotaDebito,
                    NotaDebitoBE.CodTributoIgv, NotaDebitoBE.NomTributoIgv, NotaDebitoBE.CodTributoInternacionalIgv)

        ' Only a positive amount adds a subtotal, so zero or a negative amount leaves ISC out.
        ' Nothing as the percent drops cbc:Percent.
        If Isc > 0 Then
            TaxSubtotal(writer, NotaDebitoBE, Isc, Nothing,
                        NotaDebitoBE.CodTributoIsc, NotaDebitoBE.NomTributoIsc, NotaDebitoBE.CodTributoInternacionalIsc)
        End If

        If Otros > 0 Then
            TaxSubtotal(writer, NotaDebitoBE, Otros, Nothing,
                        NotaDebitoBE.CodOtrosTributos, NotaDebitoBE.NomOtrosTributos, NotaDebitoBE.CodInternacionalOtrosTributos)
        End If

        ' It closes the cac:TaxTotal opened above, leaving the writer back at the caller's level.
        writer.WriteEndElement() '*** cac:TaxTotal

    End Sub

    ''' <summary>
    ''' One tax over the note's taxable sales, in category "S" as the note's lines are.
    ''' </summary>
    Private Sub TaxSubtotal(ByVal writer As XmlTextWriter, ByVal NotaDebitoBE As NotaDebitoBE, ByVal Impuesto As Decimal,
                            ByVal Porcentaje As String, ByVal CodTributo As String, ByVal NomTributo As String, ByVal CodInternacional As String)
        ' Every subtotal repeats the note's whole TotalVentasGravadas as its TaxableAmount,
        ' whichever tax it carries.
        writer.WriteStartElement("cac:TaxSubtotal")
        WriteMonto(writer, "cbc:TaxableAmount", NotaDebitoBE.CodMonedaNotaDebito, Monto(NotaDebitoBE.TotalVentasGravadas))
        WriteMonto(writer, "cbc:TaxAmount", NotaDebitoBE.CodMonedaNotaDebito, Impuesto)
        writer.WriteStartElement("cac:TaxCategory")
        writer.WriteStartElement("cbc:ID")
        writer.WriteAttributeString("schemeID", "UN/ECE 5305")
        writer.WriteAttributeString("schemeName", "Codigo de tributos")
        writer.WriteAttributeString("schemeAgencyName", "United Nations Economic Commission for Europe")
        writer.WriteString("S")
        writer.WriteEndElement()
        ' The percent is written as the text it arrives in, without the two-decimal formatting of
        ' amounts.
        If Porcentaje IsNot Nothing Then
            writer.WriteElementString("cbc:Percent", Porcentaje)
        End If
        writer.WriteStartElement("cac:TaxScheme")
        writer.WriteStartElement("cbc:ID")
        writer.WriteAttributeString("schemeAgencyID", "United Nations Economic Commission for Europe")
        writer.WriteAttributeString("schemeID", "UN/ECE 5153")
        writer.WriteAttributeString("schemeName", "Codigo de tributos")
        writer.WriteString(CodTributo)
        writer.WriteEndElement()
        writer.WriteElementString("cbc:Name", NomTributo)
        writer.WriteElementString("cbc:TaxTypeCode", CodInternacional)
        ' These three ends close TaxScheme, TaxCategory and TaxSubtotal in reverse order of
        ' opening.
        writer.WriteEndElement() '*** cac:TaxScheme
        writer.WriteEndElement() '*** cac:TaxCategory
        writer.WriteEndElement() '*** cac:TaxSubtotal
    End Sub

    Private Sub WriteMonto(ByVal writer As XmlTextWriter, ByVal Elemento As String, ByVal Moneda As String, ByVal Valor As Decimal)
        writer.WriteStartElement(Elemento)
        writer.WriteAttributeString("currencyID", Moneda)
        ' Two decimals with a dot and no grouping, whatever the thread culture: 20.5 gives
        ' "20.50".
        writer.WriteString(Valor.ToString("0.00", CultureInfo.InvariantCulture))
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' An empty total (a NULL column) counts as zero.
    ''' </summary>
    Private Function Monto(ByVal Valor As String) As Decimal
        ' Only null and "" count as zero. Any other text goes to Decimal.Parse, which reads it
        ' with the current culture.
        Return If(String.IsNullOrEmpty(Valor), 0D, Decimal.Parse(Valor))
    End Function

End Class
