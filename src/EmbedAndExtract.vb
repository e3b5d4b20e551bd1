Imports System.Runtime.InteropServices
Imports ceTe.DynamicPDF
Imports ceTe.DynamicPDF.Merger
Imports ceTe.DynamicPDF.Xmp
Imports Microsoft.Win32

''' <summary>
''' With ClassInterfaceType.None, COM clients reach this class only through IEmbedAndExtract.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.None)>
Public Class EmbedAndExtract
    Implements IEmbedAndExtract

    ''' <summary>
    ''' The order of these members matters: EmbedXMLInPDF uses the enum value as an index into its
    ''' list of labels, so inserting or reordering members changes the label written.
    ''' </summary>
    Public Enum eConformanceLevel
        EXTENDED
        EN16931
        BASIC_WL
        BASIC
    End Enum

    ''' <summary>
    ''' Registry.GetValue and SetValue need the full key name, including the root hive.
    ''' </summary>
    Private Const REGISTRY_PATH As String = "HKEY_CURRENT_USER\Software\norveRo"

    ''' <summary>
    ''' Returns True once the output is written. Any exception returns False, with its message in
    ''' strResponse. strResponse is never cleared on success, so callers pass "" and test it
    ''' afterwards.
    ''' </summary>
    Public Function EmbedXMLInPDF(strPDFPath As String, strXMLPath As String, strZugferdPath As String, Optional strXMLFilenameInPDF As String = "factur-x.xml", Optional ByRef strResponse As String = "", Optional ByRef intConformanceLevel As eConformanceLevel = eConformanceLevel.EXTENDED) As Boolean Implements IEmbedAndExtract.EmbedXMLInPDF
        Try
            Dim objDocument As New MergeDocument(strPDFPath)
            Dim objFile As New EmbeddedFile(File.ReadAllBytes(strXMLPath), strXMLFilenameInPDF)
            objFile.MimeType = "text/xml"
            ' "Alternative" marks the XML as another representation of the PDF's content.
            objFile.Relationship = "Alternative"
            objDocument.EmbeddedFiles.Add(objFile)

            Dim objSchema As New CustomXMPSchema()
            objSchema.DocumentType = "INVOICE"
            objSchema.DocumentFileName = strXMLFilenameInPDF
            objSchema.Version = "1.0"
            ' The split gives four labels, indexed by enum value: EN16931 = 1 gives "EN 16931",
            ' and BASIC_WL = 2 gives "BASIC WL". A value outside 0 to 3 throws, which the Catch
            ' turns into False.
            objSchema.ConformanceLevel = Split("EXTENDED,EN 16931,BASIC WL,BASIC", ",")(intConformanceLevel)
            objDocument.XmpMetadata = New XmpMetadata()
            objDocument.XmpMetadata.AddSchema(objSchema)
            objDocument.PdfFormat = PdfFormat.PdfA3b
            ' Nothing reaches strZugferdPath before Draw, so a failure in an earlier step leaves
            ' no output file.
            objDocument.Draw(strZugferdPath)
            Return True
        Catch ex As Exception
            strResponse = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the first attachment whose name equals strXMLFilenameInPDF is written. Both the
    ''' no-match path and the exception path fall through to the final Return False.
    ''' </summary>
    Public Function ExtractXMLFromPDF(strPDFPath As String, strXMLPath As String, strXMLFilenameInPDF As String, Optional ByRef strResponse As String = "factur-x.xml") As Boolean Implements IEmbedAndExtract.ExtractXMLFromPDF
        Try
            For Each objFile In New PdfDocument(strPDFPath).EmbeddedFiles
                If objFile.Name = strXMLFilenameInPDF Then
                    File.WriteAllBytes(strXMLPath, objFile.Data)
                    Return True
                End If
            Next
            ' Reached when no name matches, including when the PDF has no attachments.
            strResponse = "The PDF has no attached file " & strXMLFilenameInPDF
        Catch ex As Exception
            strResponse = ex.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' A refused key returns before the registry is touched. An accepted key is written back
    ''' unchanged. EMail is Nothing unless a caller set it.
    ''' </summary>
    Public Function CheckRegistryKey() As Boolean Implements IEmbedAndExtract.CheckRegistryKey
        Dim strKey = RegistryKey
        If Not New LicenseServer().IsValidLicense(strKey, EMail) Then Return False
        RegistryKey = strKey
        Return True
    End Function

    Public Function GetVersion() As String Implements IEmbedAndExtract.GetVersion
        ' Uses the executing assembly, so this is the library's version, not the host program's.
        Return Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
    End Function

    ''' <summary>
    ''' Unlike the two methods above, this has no Try, so a bad path or a non-PDF throws to the
    ''' caller. The VB Collection is 1-based and keeps duplicate names.
    ''' </summary>
    Public Function GetFilenames(strPDFPath As String) As Collection Implements IEmbedAndExtract.GetFilenames
        GetFilenames = New Collection()
        For Each objFile In New PdfDocument(strPDFPath).EmbeddedFiles
            GetFilenames.Add(objFile.Name)
        Next
    End Function

    ''' <summary>
    ''' Held only in memory, unlike RegistryKey.
    ''' </summary>
    Public Property EMail As String Implements IEmbedAndExtract.EMail

    Public Property RegistryKey As String Implements IEmbedAndExtract.RegistryKey
        Get
            ' GetValue gives "" when the value is missing, but Nothing when the key itself does
            ' not exist.
            Return Registry.GetValue(REGISTRY_PATH, "RegistryKey", "")
        End Get
        Set(value As String)
            Registry.SetValue(REGISTRY_PATH, "RegistryKey", value)
        End Set
    End Property

End Class
