' Stand-in for the document part of the commercial ceTe.DynamicPDF library: it opens a PDF,
' attaches files and XMP metadata and saves it, or reads attached files back, through PDFsharp.
Imports ceTe.DynamicPDF.Xmp
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

Namespace ceTe.DynamicPDF

    Public Enum PdfFormat
        Pdf
        PdfA3b
    End Enum

    Public Class EmbeddedFile
        Public ReadOnly Name As String
        Public ReadOnly Data As Byte()
        Public MimeType As String
        Public Relationship As String

        Public Sub New(data As Byte(), name As String)
            Me.Data = data
            Me.Name = name
        End Sub
    End Class

End Namespace

Namespace ceTe.DynamicPDF.Merger

    Public Class PdfDocument
        Public ReadOnly EmbeddedFiles As New List(Of EmbeddedFile)

        Public Sub New(filePath As String)
            Dim names = PdfReader.Open(filePath, PdfDocumentOpenMode.Import).Internals.Catalog.Elements.GetDictionary("/Names")
            Dim tree = If(names Is Nothing, Nothing, names.Elements.GetDictionary("/EmbeddedFiles"))
            Dim files = If(tree Is Nothing, New PdfArray(), tree.Elements.GetArray("/Names"))
            For i = 0 To files.Elements.Count - 2 Step 2
                Dim stream = files.Elements.GetDictionary(i + 1).Elements.GetDictionary("/EF").Elements.GetDictionary("/F")
                EmbeddedFiles.Add(New EmbeddedFile(stream.Stream.UnfilteredValue, files.Elements.GetString(i)))
            Next
        End Sub
    End Class

    Public Class MergeDocument
        Private ReadOnly m_Pdf As PdfSharp.Pdf.PdfDocument
        Public ReadOnly EmbeddedFiles As New List(Of EmbeddedFile)
        Public XmpMetadata As XmpMetadata
        Public PdfFormat As PdfFormat

        Public Sub New(filePath As String)
            m_Pdf = PdfReader.Open(filePath, PdfDocumentOpenMode.Modify)
        End Sub

        Public Sub Draw(filePath As String)
            Dim catalog = m_Pdf.Internals.Catalog
            For Each file In EmbeddedFiles
                Dim stream = NewObject()
                stream.Elements.SetName("/Type", "/EmbeddedFile")
                stream.Elements.SetName("/Subtype", "/" & file.MimeType)
                stream.CreateStream(file.Data)
                Dim ef As New PdfDictionary()
                ef.Elements.SetReference("/F", stream)
                Dim spec = NewObject()
                spec.Elements.SetName("/Type", "/Filespec")
                spec.Elements.SetString("/F", file.Name)
                spec.Elements.SetString("/UF", file.Name)
                spec.Elements.SetName("/AFRelationship", "/" & file.Relationship)
                spec.Elements("/EF") = ef
                Dim names = Child(Of PdfArray)(Child(Of PdfDictionary)(Child(Of PdfDictionary)(catalog, "/Names"), "/EmbeddedFiles"), "/Names")
                names.Elements.Add(New PdfString(file.Name))
                names.Elements.Add(spec.Reference)
                Child(Of PdfArray)(catalog, "/AF").Elements.Add(spec.Reference)
            Next
            If PdfFormat = PdfFormat.PdfA3b Then m_Pdf.Version = 17
            catalog.Elements.Remove("/Metadata")
            Dim objStream As New System.IO.MemoryStream()
            m_Pdf.Save(objStream)
            Dim latin1 = Text.Encoding.GetEncoding(28591)
            Dim pdf = latin1.GetString(objStream.ToArray())
            ' PDFsharp writes an XMP packet of its own as the last object before the xref table
            ' (so no other offset moves); ours takes its place under the same object number.
            Dim packet = latin1.GetString(XmpMetadata.GetPacket(PdfFormat))
            Dim number = catalog.Elements.GetReference("/Metadata").ObjectNumber
            Dim start = pdf.LastIndexOf(Chr(10) & number & " 0 obj") + 1
            Dim xref = pdf.LastIndexOf(Chr(10) & "xref") + 1
            Dim metadata = number & " 0 obj" & Chr(10) & "<</Type/Metadata/Subtype/XML/Length " & packet.Length & ">>" & Chr(10) &
                           "stream" & Chr(10) & packet & Chr(10) & "endstream" & Chr(10) & "endobj" & Chr(10)
            pdf = pdf.Substring(0, start) & metadata & pdf.Substring(xref, pdf.LastIndexOf("startxref") - xref) &
                  "startxref" & Chr(10) & (start + metadata.Length) & Chr(10) & "%%EOF" & Chr(10)
            System.IO.File.WriteAllBytes(filePath, latin1.GetBytes(pdf))
        End Sub

        Private Function NewObject() As PdfDictionary
            Dim item As New PdfDictionary(m_Pdf)
            m_Pdf.Internals.AddObject(item)
            Return item
        End Function

        Private Shared Function Child(Of T As {PdfObject, New})(parent As PdfDictionary, key As String) As T
            Dim item = TryCast(parent.Elements.GetObject(key), T)
            If item Is Nothing Then
                item = New T()
                parent.Elements(key) = item
            End If
            Return item
        End Function
    End Class

End Namespace
