' Usage: example.exe invoice.pdf invoice.xml zugferd.pdf extracted.xml
Module Program

    ''' <summary>
    ''' args must hold four paths in this order: source PDF, invoice XML, PDF to write, XML to
    ''' extract to; with fewer, indexing args throws.
    ''' </summary>
    Sub Main(args As String())
        Dim objZugferd As norveRo.IEmbedAndExtract = New norveRo.EmbedAndExtract()
        Dim strResponse As String = ""
        Console.WriteLine("Version: " & objZugferd.GetVersion())
        Console.WriteLine("EmbedXMLInPDF: " & objZugferd.EmbedXMLInPDF(args(0), args(1), args(2), "factur-x.xml", strResponse, norveRo.EmbedAndExtract.eConformanceLevel.EN16931) & " " & strResponse)
        ' strResponse stays "" when embedding succeeds, so any text here means the output PDF was
        ' not written and there is nothing to list or extract.
        If strResponse <> "" Then Return
        For Each strName In objZugferd.GetFilenames(args(2))
            Console.WriteLine("Attached: " & strName)
        Next
        Console.WriteLine("ExtractXMLFromPDF: " & objZugferd.ExtractXMLFromPDF(args(2), args(3), "factur-x.xml", strResponse) & " " & strResponse)
    End Sub

End Module
