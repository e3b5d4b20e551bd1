' Writes Factur-X invoice metadata into a PDF's XMP packet as a custom schema. Callers set the
' four string properties, and the overridden Draw reads their backing fields directly when the XMP
' writer serializes the schema. Draw emits two blocks in order. The first is an fx description
' holding the four escaped values. The second is a fixed PDF/A extension-schema block that
' declares the fx namespace, its prefix and those same four properties. Values must therefore be
' set before the metadata is written; later changes only take effect on a later draw.
Imports ceTe.DynamicPDF.Xmp

Public Class CustomXMPSchema
    Inherits XmpSchema

    ''' <summary>
    ''' These backing fields are read straight by Draw. A field never set stays Nothing, which
    ''' SecurityElement.Escape passes through and string concatenation turns into an empty element.
    ''' </summary>
    Private m_DocumentType As String
    Private m_DocumentFileName As String
    Private m_Version As String
    Private m_ConformanceLevel As String

    ''' <summary>
    ''' Each property is a plain pass-through with no validation, so any string, including markup
    ''' characters, is accepted and escaped only at output time.
    ''' </summary>
    Public Property DocumentType As String
        Set(value As String)
            m_DocumentType = value
        End Set
        Get
            Return m_DocumentType
        End Get
    End Property
    Public Property DocumentFileName As String
        Set(value As String)
            m_DocumentFileName = value
        End Set
        Get
            Return m_DocumentFileName
        End Get
    End Property

    Public Property Version As String
        Set(value As String)
            m_Version = value
        End Set
        Get
            Return m_Version
        End Get
    End Property

    Public Property ConformanceLevel As String
        Set(value As String)
            m_ConformanceLevel = value
        End Set
        Get
            Return m_ConformanceLevel
        End Get
    End Property

    ''' <summary>
    ''' The writer is expected to have opened the surrounding RDF container, since the rdf prefix is
    ''' used below without being declared here.
    ''' </summary>
    Protected Overrides Sub Draw(objXMPwriter As XmpWriter)
        ' Factur-X DocumentSummary

        objXMPwriter.BeginDescription("urn:factur-x:pdfa:CrossIndustryDocument:invoice:1p0#", "fx", "")
        ' Escape replaces XML special characters, so a value such as A&B is written as A&amp;B and
        ' cannot break the element structure.
        objXMPwriter.Draw("		<fx:DocumentType>" & Security.SecurityElement.Escape(m_DocumentType) & "</fx:DocumentType>" & Chr(10))
        objXMPwriter.Draw("		<fx:DocumentFileName>" & Security.SecurityElement.Escape(m_DocumentFileName) & "</fx:DocumentFileName>" & Chr(10))
        objXMPwriter.Draw("		<fx:Version>" & Security.SecurityElement.Escape(m_Version) & "</fx:Version>" & Chr(10))
        objXMPwriter.Draw("		<fx:ConformanceLevel>" & Security.SecurityElement.Escape(m_ConformanceLevel) & "</fx:ConformanceLevel>" & Chr(10))
        ' EndDescription closes the fx description before the next block opens, keeping the two
        ' rdf:Description elements siblings rather than nested.
        objXMPwriter.EndDescription()

        ' Factur-X extension schema

        objXMPwriter.Draw("		<rdf:Description xmlns:pdfaExtension=""http://www.aiim.org/pdfa/ns/extension/"" xmlns:pdfaSchema=""http://www.aiim.org/pdfa/ns/schema#"" xmlns:pdfaProperty=""http://www.aiim.org/pdfa/ns/property#"" rdf:about="""">" + Chr(10))
        objXMPwriter.Draw("			<pdfaExtension:schemas>" & Chr(10))
        objXMPwriter.Draw("				<rdf:Bag>" & Chr(10))
        objXMPwriter.Draw("					<rdf:li rdf:parseType=""Resource"">" + Chr(10))
        objXMPwriter.Draw("						<pdfaSchema:schema>Factur-X PDFA Extension Schema</pdfaSchema:schema>" & Chr(10))
        objXMPwriter.Draw("						<pdfaSchema:namespaceURI>urn:factur-x:pdfa:CrossIndustryDocument:invoice:1p0#</pdfaSchema:namespaceURI>" & Chr(10))
        objXMPwriter.Draw("						<pdfaSchema:prefix>fx</pdfaSchema:prefix>" & Chr(10))
        objXMPwriter.Draw("						<pdfaSchema:property>" + Chr(10))
        objXMPwriter.Draw("							<rdf:Seq>" + Chr(10))
        objXMPwriter.Draw("								<rdf:li rdf:parseType=""Resource"">" + Chr(10))
        ' Each rdf:li entry declares one property, and its name must equal an element name written
        ' in the fx description.
        objXMPwriter.Draw("									<pdfaProperty:name>DocumentFileName</pdfaProperty:name>" & Chr(10))
        objXMPwriter.Draw("									<pdfaProperty:valueType>Text</pdfaProperty:valueType>" & Chr(10))
        objXMPwriter.Draw("									<pdfaProperty:category>external</pdfaProperty:category>" & Chr(10))
        objXMPwriter.Draw("									<pdfaProperty:description>name of the embedded XML invoice file</pdfaProperty:description>" & Chr(10))
        objXMPwriter.Draw("								</rdf:li>" + Chr(10))
        objXMPwriter.Draw("								<rdf:li rdf:parseType=""Resource"">" + Chr(10))
        objXMPwriter.Draw("									<pdfaProperty:name>DocumentType</pdfaProperty:name>" & Chr(10))
        objXMPwriter.Draw("									<pdfaProperty:valueType>Text</pdfaProperty:valueType>" & Chr(10))
        objXMPwriter.Draw("									<pdfaProperty:category>external</pdfaProperty:category>" & Chr(10))
        ' This is fixed description text; the actual DocumentType value is written only in the fx
        ' block.
        objXMPwriter.Draw("									<pdfaProperty:description>INVOICE</pdfaProperty:description>" & Chr(10))
        objXMPwriter.Draw("								</rdf:li>" + Chr(10))
        objXMPwriter.Draw("								<rdf:li rdf:parseType=""Resource"">" + Chr(10))
        objXMPwriter.Draw("									<pdfaProperty:name>Version</pdfaProperty:name>" & Chr(10))
        objXMPwriter.Draw("									<pdfaProperty:valueType>Text</pdfaProperty:valueType>" & Chr(10))
        objXMPwriter.Draw("									<pdfaProperty:category>external</pdfaProperty:category>" & Chr(10))
        objXMPwriter.Draw("									<pdfaProperty:description>The actual version of the Factur-X XML schema</pdfaProperty:description>" & Chr(10))
        objXMPwriter.Draw("								</rdf:li>" + Chr(10))
        objXMPwriter.Draw("								<rdf:li rdf:parseType=""Resource"">" + Chr(10))
        objXMPwriter.Draw("									<pdfaProperty:name>ConformanceLevel</pdfaProperty:name>" & Chr(10))
        objXMPwriter.Draw("									<pdfaProperty:valueType>Text</pdfaProperty:valueType>" & Chr(10))
        objXMPwriter.Draw("									<pdfaProperty:category>external</pdfaProperty:category>" & Chr(10))
        objXMPwriter.Draw("									<pdfaProperty:description>The conformance level of the embedded Factur-X data</pdfaProperty:description>" & Chr(10))
        objXMPwriter.Draw("								</rdf:li>" + Chr(10))

        ' The closing tags run in reverse order of the openings, which keeps the hand-built XML
        ' well formed.
        objXMPwriter.Draw("							</rdf:Seq>" + Chr(10))
        objXMPwriter.Draw("						</pdfaSchema:property>" + Chr(10))
        objXMPwriter.Draw("					</rdf:li>" + Chr(10))
        objXMPwriter.Draw("				</rdf:Bag>" & Chr(10))
        objXMPwriter.Draw("			</pdfaExtension:schemas>" & Chr(10))
        objXMPwriter.Draw("		</rdf:Description>" + Chr(10))

    End Sub

End Class
