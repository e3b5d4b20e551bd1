Imports Microsoft.Win32
Imports norveRo
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

''' <summary>
''' xUnit builds a new instance for each test, so each test gets its own temporary folder and fresh
''' files. The folders are not deleted.
''' </summary>
Public Class EmbedAndExtractTests

    ''' <summary>
    ''' Field initializers run in declaration order, so the folder exists before m_Xml and m_Out are
    ''' combined from it.
    ''' </summary>
    Private ReadOnly m_Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    Private ReadOnly m_Zugferd As IEmbedAndExtract = New EmbedAndExtract()
    Private ReadOnly m_Xml As String = Path.Combine(m_Folder, "invoice.xml")
    Private ReadOnly m_Out As String = Path.Combine(m_Folder, "zugferd.pdf")

    Public Sub New()
        Dim objPdf As New PdfDocument()
        objPdf.AddPage()
        objPdf.Save(Path.Combine(m_Folder, "blank.pdf"))
        ' The non-ASCII "Größe" makes the byte-for-byte comparisons fail if extraction re-encodes
        ' the XML.
        File.WriteAllText(m_Xml, "<?xml version=""1.0""?><Invoice>Größe 42</Invoice>")
    End Sub

    ''' <summary>
    ''' Asserts that embedding succeeded, then reopens the output read-only and returns its catalog
    ''' so tests can inspect the raw PDF structure. The literal "" passed for strResponse discards
    ''' any message.
    ''' </summary>
    Private Function Embed(Optional strName As String = "factur-x.xml", Optional intLevel As EmbedAndExtract.eConformanceLevel = EmbedAndExtract.eConformanceLevel.EXTENDED) As PdfDictionary
        Assert.True(m_Zugferd.EmbedXMLInPDF(Path.Combine(m_Folder, "blank.pdf"), m_Xml, m_Out, strName, "", intLevel))
        Return PdfReader.Open(m_Out, PdfDocumentOpenMode.Import).Internals.Catalog
    End Function

    <Fact>
    Public Sub EmbedXMLInPDF_AttachesTheXmlAndWritesFacturXMetadata()
        ' The name contains &, < and >, so it tests the XML escaping checked at the
        ' DocumentFileName assertion. BASIC_WL must come out as "BASIC WL".
        Dim objCatalog = Embed("Rechnung & Co <1>.xml", EmbedAndExtract.eConformanceLevel.BASIC_WL)
        ' The first /AF entry is the file specification of the embedded XML.
        Dim objSpec = objCatalog.Elements.GetArray("/AF").Elements.GetDictionary(0)
        Assert.Equal("/Alternative", objSpec.Elements.GetName("/AFRelationship"))
        ' The MIME type is expected as a PDF name, with a leading slash.
        Assert.Equal("/text/xml", objSpec.Elements.GetDictionary("/EF").Elements.GetDictionary("/F").Elements.GetName("/Subtype"))
        Dim strXmp = Text.Encoding.UTF8.GetString(objCatalog.Elements.GetDictionary("/Metadata").Stream.Value)
        ' These two entries identify PDF/A-3b, which follows from the PdfA3b format set by
        ' EmbedXMLInPDF.
        Assert.Contains("<pdfaid:part>3</pdfaid:part>", strXmp)
        Assert.Contains("<pdfaid:conformance>B</pdfaid:conformance>", strXmp)
        Assert.Contains("<fx:DocumentType>INVOICE</fx:DocumentType>", strXmp)
        Assert.Contains("<fx:DocumentFileName>Rechnung &amp; Co &lt;1&gt;.xml</fx:DocumentFileName>", strXmp)
        Assert.Contains("<fx:Version>1.0</fx:Version>", strXmp)
        Assert.Contains("<fx:ConformanceLevel>BASIC WL</fx:ConformanceLevel>", strXmp)
    End Sub

    <Fact>
    Public Sub EmbedXMLInPDF_ReturnsFalseWithTheMessageForAMissingPdf()
        Dim strResponse As String = ""
        ' The named argument skips the optional name and conformance level. Opening the missing
        ' PDF throws, and the caught message is expected to include the path.
        Assert.False(m_Zugferd.EmbedXMLInPDF(Path.Combine(m_Folder, "missing.pdf"), m_Xml, m_Out, strResponse:=strResponse))
        Assert.Contains("missing.pdf", strResponse)
    End Sub

    <Fact>
    Public Sub ExtractXMLFromPDF_WritesTheEmbeddedXmlBackAlsoWhenAnotherToolCompressedIt()
        Embed()
        Dim strBack = Path.Combine(m_Folder, "back.xml")
        Assert.True(m_Zugferd.ExtractXMLFromPDF(m_Out, strBack, "factur-x.xml"))
        Assert.Equal(File.ReadAllBytes(m_Xml), File.ReadAllBytes(strBack))

        ' Re-saves the attachment Flate-compressed with a /Filter entry, so the second extraction
        ' must decode it to reproduce the original bytes.
        Dim objPdf = PdfReader.Open(m_Out, PdfDocumentOpenMode.Modify)
        Dim objStream = objPdf.Internals.Catalog.Elements.GetArray("/AF").Elements.GetDictionary(0).Elements.GetDictionary("/EF").Elements.GetDictionary("/F")
        objStream.Stream.Value = PdfSharp.Pdf.Filters.Filtering.FlateDecode.Encode(objStream.Stream.Value, PdfFlateEncodeMode.Default)
        objStream.Elements.SetName("/Filter", "/FlateDecode")
        objPdf.Save(m_Out)
        ' Deleting the file ensures the comparison below cannot pass on the first extraction's
        ' output.
        File.Delete(strBack)
        Assert.True(m_Zugferd.ExtractXMLFromPDF(m_Out, strBack, "factur-x.xml"))
        Assert.Equal(File.ReadAllBytes(m_Xml), File.ReadAllBytes(strBack))
    End Sub

    <Fact>
    Public Sub ExtractXMLFromPDF_ReturnsFalseForAnUnknownNameOrAFileThatIsNoPdf()
        Dim strResponse As String = ""
        ' blank.pdf has no attachments, so the "no attached file" message naming factur-x.xml is
        ' expected.
        Assert.False(m_Zugferd.ExtractXMLFromPDF(Path.Combine(m_Folder, "blank.pdf"), Path.Combine(m_Folder, "back.xml"), "factur-x.xml", strResponse))
        Assert.Contains("factur-x.xml", strResponse)
        strResponse = ""
        ' The XML file is not a PDF, so opening it throws and the caught message must be
        ' non-empty.
        Assert.False(m_Zugferd.ExtractXMLFromPDF(m_Xml, Path.Combine(m_Folder, "back.xml"), "factur-x.xml", strResponse))
        Assert.NotEqual("", strResponse)
    End Sub

    <Fact>
    Public Sub GetFilenames_ListsTheAttachedFiles()
        Embed("order.xml")
        Dim colNames = m_Zugferd.GetFilenames(m_Out)
        Assert.Equal(1, colNames.Count)
        ' The Collection is 1-based, so index 1 is the only name.
        Assert.Equal("order.xml", colNames(1))
    End Sub

    <Fact>
    Public Sub GetVersion_IsTheVersionOfTheLibraryAssembly()
        Dim objName = GetType(EmbedAndExtract).Assembly.GetName()
        Assert.Equal("pelrevex.Zugferd", objName.Name)
        Assert.Equal(objName.Version.ToString(), m_Zugferd.GetVersion())
    End Sub

    <Fact>
    Public Sub RegistryKey_IsKeptInTheRegistry()
        ' Writes to the real HKEY_CURRENT_USER of the user running the tests, and the value is not
        ' restored afterwards.
        m_Zugferd.RegistryKey = "KEY-1"
        Assert.Equal("KEY-1", Registry.GetValue("HKEY_CURRENT_USER\Software\norveRo", "RegistryKey", Nothing))
    End Sub

    <Fact>
    Public Sub CheckRegistryKey_RefusedByTheLicenceServerLeavesTheRegistryAsItWas()
        ' The licence check here refuses KEY-2, so CheckRegistryKey returns False before writing,
        ' and the stored key must still read KEY-2.
        m_Zugferd.RegistryKey = "KEY-2"
        m_Zugferd.EMail = "buyer@example.com"
        Assert.False(m_Zugferd.CheckRegistryKey())
        Assert.Equal("KEY-2", m_Zugferd.RegistryKey)
    End Sub

End Class
