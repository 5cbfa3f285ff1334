''' <summary>
''' Holds a report message as three typed lists: tag reports, survey data fields and vendor
''' parameters. They are written, sized and serialized to XML in that same order. Reading parses
''' every element in the body into one flat list, then cuts the three groups out of it one after
''' another. Each group starts where the previous one ended, so the wire order of the groups must
''' match the order of the fields.
''' </summary>
Friend NotInheritable Class RoAccessReport
    Inherits ProtocolMessage


#Region "Properties and Fields"

    Protected Friend Const MessageName As String = "RO_ACCESS_REPORT"
    Protected Friend Const MessageType As UShort = 61US

    Public TagReports As List(Of TagReportData)
    Public ReportItems As List(Of SurveyReportDataField)
    Public ReportEntries As List(Of VendorParameter)

#End Region

#Region "Constructors"

    ''' <summary>
    ''' All three lists are created empty, so a new report can be written or sized before anything
    ''' is added to it.
    ''' </summary>
    Public Sub New(ByVal id As UInteger)
        MyBase.New(id)
        TagReports = New List(Of TagReportData)
        ReportItems = New List(Of SurveyReportDataField)
        ReportEntries = New List(Of VendorParameter)
    End Sub

    ''' <summary>
    ''' The lists are not created here; ReadBody assigns each of them from the parsed elements.
    ''' </summary>
    Protected Friend Sub New(ByVal msg As BigEndianReader)
        ReadFrom(msg)
    End Sub

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(9971)
        End Get
    End Property

    Public Overrides ReadOnly Property ProtocolCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(5672))
        End Get
    End Property

    Public Overrides ReadOnly Property PayloadSize() As UInteger
        Get
            Return SerializationHelper.GetSerializedLength(TagReports) + SerializationHelper.GetSerializedLength(ReportItems) + SerializationHelper.GetSerializedLength(ReportEntries)
        End Get
    End Property

#End Region

#Region "Subroutines"

    Protected Overrides Sub ReadBody(ByVal msg As BigEndianReader, ByVal len As UInteger)

        Dim params As List(Of ProtocolElement)

        Dim current_pos As UInteger = len
        ' Parses all elements within the body length up front into one flat list, which the typed
        ' groups are then taken from by index.
        params = CollectionReader.ReadElements(msg, current_pos)

        Dim new_pos As Integer = EmbeddedData.ReadInt32(5676)
        TagReports = SerializationHelper.ExtractRange(Of TagReportData)(params, new_pos, EmbeddedData.ReadInt32(5680), EmbeddedData.ReadInt32(5684))
        ' Advances past the tag reports just taken. For example, if the start index is s and three
        ' tag reports are found, the survey fields are looked for from s+3.
        new_pos += TagReports.Count
        ReportItems = SerializationHelper.ExtractRange(Of SurveyReportDataField)(params, new_pos, EmbeddedData.ReadInt32(5688), EmbeddedData.ReadInt32(5692))
        ' Continuing that example, two survey fields move the start to s+5 for the vendor
        ' parameters.
        new_pos += ReportItems.Count
        ReportEntries = SerializationHelper.ExtractRange(Of VendorParameter)(params, new_pos, EmbeddedData.ReadInt32(5696), EmbeddedData.ReadInt32(5700))

    End Sub

    Protected Overrides Sub WriteBody(ByVal msg As PacketWriter)

        ' Write order matches the order that ReadBody extracts the groups in, so a written report
        ' reads back into the same lists.
        msg.Write(TagReports)
        msg.Write(ReportItems)
        msg.Write(ReportEntries)

    End Sub

    Protected Overrides Sub WriteXmlBody(ByVal w As Xml.XmlWriter)

        SerializationHelper.WriteElement(Of TagReportData)(w, StringResources.ReadString(11160), TagReports)
        SerializationHelper.WriteElement(Of SurveyReportDataField)(w, StringResources.ReadString(11334), ReportItems)
        SerializationHelper.WriteElement(Of VendorParameter)(w, StringResources.ReadString(11371), ReportEntries)

    End Sub

#End Region

End Class
