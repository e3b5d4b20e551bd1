Imports System.Runtime.InteropServices

''' <summary>
''' InterfaceIsDual lets COM clients bind early through the vtable or late through IDispatch. The
''' vtable follows member order, so reordering members, inserting members or changing their
''' signatures breaks clients that are already compiled against this interface; new members belong
''' at the end. The Optional parameters keep their defaults for COM callers, and the ByRef
''' strResponse parameters carry messages back to the caller.
''' </summary>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IEmbedAndExtract

    ''' <summary>
    ''' This function is designed to embed the XML invoice to the PDF/A-3 file according to 
    ''' the Zugferd/Factur-X standard. 
    ''' </summary>
    ''' <param name="strPDFPath">PDF-A/3 file path which has to contain the placeholder </param>
    ''' <param name="strXMLPath">XML invoice-file path</param>
    ''' <param name="strZugferdPath">Resulting ZUGFeRD- or FacturX-file path</param>
    ''' <param name="strXMLFilenameInPDF">Optional Parameter: Filename of the file in PDF/A-3 E-TU. Default is factur-x.xml</param>
    ''' <param name="strResponse">Optional Parameter: Contains the response message in case of an error</param>
    ''' <param name="intConformanceLevel">Optional Parameter: Enumeration for conformance levels EXTENDED, EN16931, BASIC_WL, BASIC, Default is EXTENDED</param>
    ''' <returns>True if successful, false otherwise</returns>
    Function EmbedXMLInPDF(strPDFPath As String, strXMLPath As String, strZugferdPath As String, Optional strXMLFilenameInPDF As String = "factur-x.xml", Optional ByRef strResponse As String = "", Optional ByRef intConformanceLevel As EmbedAndExtract.eConformanceLevel = EmbedAndExtract.eConformanceLevel.EXTENDED) As Boolean

    ''' <summary>
    ''' Function to extract the xml-invoice from the ZUGFeRD, or FacturX compatible PDF/A-3 file
    ''' </summary>
    ''' <param name="strPDFPath">ZUGFeRD or FacturX-file path</param>
    ''' <param name="strResponse">Optional Parameter: Contains the response message in case of an error</param>
    ''' <param name="strXMLPath">XML invoice-file path</param>
    ''' <param name="strXMLFilenameInPDF">Filename of the file in PDF/A-3 E-TU</param>
    ''' <returns>True if successful, false otherwise</returns>
    Overloads Function ExtractXMLFromPDF(strPDFPath As String, strXMLPath As String, strXMLFilenameInPDF As String, Optional ByRef strResponse As String = "factur-x.xml") As Boolean

    ''' <summary>
    ''' This Function sets the registry key if the user has a valid license
    ''' </summary>
    ''' <returns>True if successful, false otherwise</returns>
    Function CheckRegistryKey() As Boolean

    ''' <summary>
    ''' This Function returns the version of pelrevex.Zugferd.dll
    ''' </summary>
    ''' <returns>A string, containing the version number</returns>
    Function GetVersion() As String


    ''' <summary>
    ''' This Function lists associated files of a PDF
    ''' </summary>
    ''' <param name="strPDFPath">PDF path</param>
    Function GetFilenames(strPDFPath As String) As Microsoft.VisualBasic.Collection


    ''' <summary>
    ''' This Property sets the email address of the user where the request shall be send to
    '''This email address is optional
    ''' </summary>
    Property EMail As String

    ''' <summary>
    ''' This Property sets and gets the license registry key from registry 
    ''' </summary>
    Property RegistryKey As String

End Interface
