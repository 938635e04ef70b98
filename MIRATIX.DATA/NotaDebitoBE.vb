' Holds one debit note's header as auto-implemented properties with no logic, validation or
' defaults of its own, so every value stays exactly as a caller sets it. Dates, times, amounts,
' percentages and codes are kept as String, and the system timestamps are Date or Nullable(Of
' Date). Line items travel separately in Detalle as NotaDebitoItem objects.
Option Strict Off
Imports System
Imports System.Collections.Generic


Public Class NotaDebitoBE
    Public Property IdNotaDebito As Integer
    Public Property FecEmisionNotaDebito As String
    Public Property HoraEmisionNotaDebito As String
    Public Property CodTipoDocumentoSunat As String
    Public Property NumCorrelativo As String
    Public Property CodMonedaNotaDebito As String
    Public Property CodTipoNotaDebito As String
    Public Property DesTipoNotaDebito As String
    Public Property DesMotivoNotaDebito As String
    Public Property CodTipoComprobanteReferencia As String
    Public Property NroComprobanteReferencia As String
    Public Property CodGuiaReferencia As String
    Public Property SerieNroGuiaReferencia As String
    Public Property CodTipoDocumentoAdicional As String
    Public Property SerieNroDocumentoAdicional As String
    Public Property CodTipoDocIdentidadAdquiriente As String
    Public Property NumDocIdentidadAdquiriente As String
    Public Property RazonSocialAdquiriente As String
    Public Property EmailAdquiriente As String
    Public Property DireccionAdquiriente As String
    Public Property CodVentasGravadas As String
    ''' <summary>
    ''' Amounts such as this total are strings, so any sum or comparison needs an explicit parse.
    ''' Nothing here checks that they hold numbers or that they add up to ImporteTotalNotaDebito.
    ''' </summary>
    Public Property TotalVentasGravadas As String
    Public Property CodVentasInafectas As String
    Public Property TotalVentasInafectas As String
    Public Property CodVentasExoneradas As String
    Public Property TotalVentasExoneradas As String
    Public Property TotalIgvNotaDebito As String
    Public Property CodTributoIgv As String
    Public Property CodTributoInternacionalIgv As String
    Public Property NomTributoIgv As String
    Public Property TotalIsc As String
    Public Property CodTributoIsc As String
    Public Property CodTributoInternacionalIsc As String
    Public Property NomTributoIsc As String
    Public Property TotalOtrosTributos As String
    Public Property CodOtrosTributos As String
    Public Property CodInternacionalOtrosTributos As String
    Public Property NomOtrosTributos As String
    Public Property TotalOtrosCargos As String
    Public Property CodTotalDescuentos As String
    Public Property TotalDescuentos As String
    Public Property ImporteTotalNotaDebito As String
    ''' <summary>
    ''' The percentage is also a string, and no format is enforced for it.
    ''' </summary>
    Public Property PorcIgvNotaDebito As String
    Public Property CodLeyendaNotaDebito As String
    Public Property DesLeyendaNotaDebito As String
    Public Property VersionUbl As String
    Public Property VersionDoc As String
    Public Property CodigoRespuesta As String
    Public Property Observacion As String
    ''' <summary>
    ''' Estado, EstadoNotaDebito and EstadoWeb are Integers that default to 0 when unset, and the
    ''' class gives no meaning to any value.
    ''' </summary>
    Public Property Estado As Integer
    Public Property EstadoNotaDebito As Integer
    Public Property EstadoWeb As Integer
    Public Property ValorFirma As String
    Public Property RutaComprobanteXML As String
    Public Property RutaRespuestaSunatXML As String
    Public Property Maquina As String
    Public Property IdUsuario As Integer
    ''' <summary>
    ''' A non-nullable Date left unassigned reads as Date.MinValue, not Nothing, so "not set" is
    ''' indistinguishable from that date here and on FechaRegistro.
    ''' </summary>
    Public Property FechaHoraSistemaExterno As Date
    ''' <summary>
    ''' These Nullable(Of Date) timestamps stay Nothing until assigned, which lets callers tell an
    ''' unset time from a real one.
    ''' </summary>
    Public Property FechaHoraSunat As Nullable(Of Date)
    Public Property FechaHoraWeb As Nullable(Of Date)
    Public Property FechaRegistro As Date
    Public Property FechaHoraRespuestaSunat As Nullable(Of Date)
    Public Property RutaComprobanteZIP As String
    Public Property RutaComprobantePDF As String
    Public Property RutaRespuestaSunatZIP As String
    Public Property SerieComprobante As String
    Public Property NumeroComprobante As String
    Public Property CodTipoTributo_C05 As String
    Public Property t07_tipdoc_c01 As String
    ''' <summary>
    ''' Detalle has no initializer, so it is Nothing until a list is assigned, and calling Add
    ''' before that throws NullReferenceException.
    ''' </summary>
    Public Property Detalle As List(Of NotaDebitoItem)
End Class
