''' <summary>
''' One run of the library as a service uses it: each seeded waybill is written, zipped, sent to
''' the GRE API, polled, its CDR stored and its web record published; then what GetByID reads
''' back is printed. run.sh starts the local servers and loads the seed first.
''' </summary>
Module Program

    Sub Main()
        Dim emisor = New EmisorDAO().GetByID(1)

        Dim transportista As New GuiaTransportistaDAO
        transportista.CreateFileXML21(1)
        transportista.ZipXML(1)
        transportista.EnviarGRE(transportista.GetByID(1), emisor)
        transportista.SaveConstanciaRecepcionZIP(1, transportista.GetStatusGRE(1, emisor).arcCdr)
        transportista.SaveCloud(emisor, 1)
        Dim gt = transportista.GetByID(1)
        Console.WriteLine("Guia transportista {0}: {1}, ticket {2}, CDR {3}", gt.NumCorrelativo, CType(gt.Estado, eEstadoSunat), gt.NroTicket, gt.RutaRespuestaSunatXML)

        Dim remision As New GuiaRemisionDAO
        remision.CreateFileXML21(1)
        remision.ZipXML(1)
        remision.EnviarGRE(remision.GetByID(1), emisor)
        remision.SaveConstanciaRecepcionZIP(1, remision.GetStatusGRE(1, emisor).arcCdr)
        remision.SaveCloud(emisor, 1)
        Dim gr = remision.GetByID(1)
        Console.WriteLine("Guia remision {0}: {1}, ticket {2}, CDR {3}", gr.NumCorrelativo, CType(gr.Estado, eEstadoSunat), gr.NroTicket, gr.RutaRespuestaSunatXML)
    End Sub

End Module
