Imports System.Xml

''' <summary>
''' Issue 3: the reads of every document through its DAO, against the SQL Server stand-in.
''' </summary>
Public Class LecturaTests
    Inherits ConServidores

    Private Shared Function Numeros(dt As DataTable, columna As String) As String()
        ' Each cell goes through ToString, so DBNull becomes "" and numbers take their default
        ' text.
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) r(columna).ToString()).ToArray()
    End Function

    Private Shared Function RaizXml(xml As String) As XmlElement
        Dim doc As New XmlDocument
        ' LoadXml throws XmlException on text that is not well-formed XML with one root, so
        ' parsing alone checks what GetByIDXML returns.
        doc.LoadXml(xml)
        Return doc.DocumentElement
    End Function

    <Fact>
    Public Sub GuiaRemision_GetByID_CabeceraYLineas()
        Dim be = New GuiaRemisionDAO().GetByID(2)
        Assert.Equal("T001-00000002", be.NumCorrelativo)
        ' The waybill's emission date is read as text in year-month-day form, while the
        ' retention's emission date is a Date value.
        Assert.Equal("2026-12-10", be.FecEmision)
        Assert.Equal({"IMP-0101", "IMP-0102"}, be.Detalle.Select(Function(d) d.CodProducto))
    End Sub

    <Fact>
    Public Sub GuiaRemision_GetByIDXML_Y_GetByAll()
        Dim dao As New GuiaRemisionDAO
        Assert.Contains("T001-00000001", RaizXml(dao.GetByIDXML(1)).OuterXml)
        ' The date range must pick out exactly one waybill, which checks both ends of the filter.
        Assert.Equal({"T001-00000001"}, Numeros(dao.GetByAll(#2026-12-01#, #2026-12-05#), "NumCorrelativo"))
    End Sub

    <Fact>
    Public Sub GuiaTransportista_GetByID_CabeceraYLineas()
        Dim be = New GuiaTransportistaDAO().GetByID(1)
        Assert.Equal("V001-00000001", be.NumCorrelativo)
        Assert.Equal(1, be.IdGuiaTransportista)
        Assert.Equal({"PRD-0101", "PRD-0102"}, be.Detalle.Select(Function(d) d.CodProducto))
    End Sub

    <Fact>
    Public Sub GuiaTransportista_GetByIDXML_Y_GetByAll()
        Dim dao As New GuiaTransportistaDAO
        Assert.Contains("V001-00000002", RaizXml(dao.GetByIDXML(2)).OuterXml)
        Assert.Equal({"V001-00000002"}, Numeros(dao.GetByAll(#2026-12-06#, #2026-12-31#), "NumCorrelativo"))
    End Sub

    <Fact>
    Public Sub NotaDebito_GetByID_CabeceraYLineas()
        Dim be = New NotaDebitoDAO().GetByID(1)
        Assert.Equal("FD01-00000001", be.NumCorrelativo)
        Assert.Equal(2, be.Detalle.Count)
        ' Index 1 is the second line of the note.
        Assert.Equal("SRV-GAS", be.Detalle(1).CodProducto)
    End Sub

    <Fact>
    Public Sub NotaDebito_GetByIDXML_Y_GetByAll()
        Dim dao As New NotaDebitoDAO
        Assert.Contains("FD01-00000002", RaizXml(dao.GetByIDXML(2)).OuterXml)
        ' Both notes fall inside the range and come back in this order.
        Assert.Equal({"FD01-00000001", "FD01-00000002"}, Numeros(dao.GetByAll(#2026-12-01#, #2026-12-10#), "NumCorrelativo"))
    End Sub

    <Fact>
    Public Sub Retencion_GetById_CabeceraYLineas()
        Dim be = New RetencionDAO().GetById(2)
        Assert.Equal("R001-00000002", be.SerieNumero)
        Assert.Equal(#2026-12-10#, be.FechaEmision)
        Assert.Equal({"F001-00000470", "F001-00000471"}, be.Items.Select(Function(i) i.DocRelNumero))
    End Sub

    <Fact>
    Public Sub Retencion_GetByIdXML_Y_GetByAll()
        Dim dao As New RetencionDAO
        Assert.Contains("R001-00000001", RaizXml(dao.GetByIdXML(1)).OuterXml)
        ' A range without rows gives an empty table rather than Nothing.
        Assert.Empty(Numeros(dao.GetByAll(#2026-11-01#, #2026-11-30#), "SerieNumero"))
    End Sub

    <Fact>
    Public Sub Catalogos_Intervalos_Locales_Proveedores()
        Assert.Equal(3, New IntervaloEnvioDAO().GetByAll().Rows.Count)
        Assert.Equal({"0000", "0001"}, Numeros(New LocalDAO().GetByALL(), "CodLocal"))
        ' The argument 2 is passed as it stands; two rows are expected back.
        Assert.Equal(2, New ProveedorElectronicoDAO().GetProveedores(2).Rows.Count)
    End Sub

    <Fact>
    Public Sub IdSinFila_DevuelveObjetoVacio()
        ' An id with no row yields an object with id 0 and an empty Detalle list that is not
        ' Nothing.
        Dim be = New GuiaRemisionDAO().GetByID(99)
        Assert.Equal(0, be.IdGuiaRemision)
        Assert.Empty(be.Detalle)
    End Sub

End Class
