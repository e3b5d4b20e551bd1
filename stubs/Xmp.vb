' Stand-in for the XMP part of the commercial ceTe.DynamicPDF library: a schema draws its
' rdf:Description elements into an XmpWriter, and XmpMetadata wraps them in the XMP packet.
Imports System.Text

Namespace ceTe.DynamicPDF.Xmp

    Public MustInherit Class XmpSchema
        Protected Friend MustOverride Sub Draw(xwriter As XmpWriter)
    End Class

    Public Class XmpWriter
        Friend ReadOnly m_Text As New StringBuilder()

        Public Sub BeginDescription(namespaceURI As String, prefix As String, about As String)
            Draw("	<rdf:Description rdf:about=""" & about & """ xmlns:" & prefix & "=""" & namespaceURI & """>" & Chr(10))
        End Sub

        Public Sub Draw(text As String)
            m_Text.Append(text)
        End Sub

        Public Sub EndDescription()
            Draw("	</rdf:Description>" & Chr(10))
        End Sub
    End Class

    Public Class XmpMetadata
        Private ReadOnly m_Schemas As New List(Of XmpSchema)

        Public Sub AddSchema(schema As XmpSchema)
            m_Schemas.Add(schema)
        End Sub

        Friend Function GetPacket(format As PdfFormat) As Byte()
            Dim xwriter As New XmpWriter()
            xwriter.Draw("<?xpacket begin=""" & ChrW(&HFEFF) & """ id=""W5M0MpCehiHzreSzNTczkc9d""?>" & Chr(10) &
                         "<x:xmpmeta xmlns:x=""adobe:ns:meta/"">" & Chr(10) &
                         "<rdf:RDF xmlns:rdf=""http://www.w3.org/1999/02/22-rdf-syntax-ns#"">" & Chr(10))
            If format = PdfFormat.PdfA3b Then
                xwriter.BeginDescription("http://www.aiim.org/pdfa/ns/id/", "pdfaid", "")
                xwriter.Draw("		<pdfaid:part>3</pdfaid:part>" & Chr(10) & "		<pdfaid:conformance>B</pdfaid:conformance>" & Chr(10))
                xwriter.EndDescription()
            End If
            For Each schema In m_Schemas
                schema.Draw(xwriter)
            Next
            xwriter.Draw("</rdf:RDF>" & Chr(10) & "</x:xmpmeta>" & Chr(10) & "<?xpacket end=""w""?>")
            Return Encoding.UTF8.GetBytes(xwriter.m_Text.ToString())
        End Function
    End Class

End Namespace
