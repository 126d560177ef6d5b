Namespace Client

    ''' <summary>How a client or group search matches its text. Sent to the procedures by name.</summary>
    Public Enum SearchTypes
        ''' <summary>
        ''' Because these values travel by name, renaming a member changes the text the procedures
        ''' receive; reordering members does not.
        ''' </summary>
        BeginsWith
        Contains
        OrganizationCode
    End Enum

    ''' <summary>What a save does with an entry of a list.</summary>
    Public Enum RowState
        ''' <summary>
        ''' Insert is the first member and so has the value 0. Any entity whose RowState is never
        ''' set therefore counts as Insert, and XmlSerializer writes it as "Insert".
        ''' </summary>
        Insert
        Modified
    End Enum

    ''' <summary>A client as the client data service holds it.</summary>
    Public Class ClientEntity
        ''' <summary>
        ''' XmlSerializer, which DALCBase uses for entities, names elements after properties exactly
        ''' as written. Renaming commonInfo or id, even only in case, changes the XML.
        ''' </summary>
        Public Property commonInfo As ClientCommonInfoEntity
        Public Property AccountID As Integer
    End Class

    Public Class ClientCommonInfoEntity
        Public Property Name1 As String
        ''' <summary>
        ''' id carries both the new client ID and the stored one, so an edit sends the before and
        ''' after values together.
        ''' </summary>
        Public Property id As ClientIdEntity
        Public Property PrimaryEmail As String
        ''' <summary>
        ''' This is GUID text, in the same form DocumentDALC parses with New Guid.
        ''' </summary>
        Public Property ClientGUID As String
        ''' <summary>The name stored before the edit.</summary>
        Public Property ExistingName As String
    End Class

    Public Class ClientIdEntity
        Public Property NewId As String
        ''' <summary>The client ID stored before the edit.</summary>
        Public Property ExistingId As String
    End Class

    ''' <summary>A client's document record: its folders, office and tax client IDs.</summary>
    Public Class ClientDocumentEntity
        ''' <summary>
        ''' The client GUID is kept as a string and must be valid GUID text wherever it is parsed.
        ''' </summary>
        Public Property ClientGUID As String
        Public Property ClientID As String
        Public Property Name1 As String
        Public Property AccountID As Integer
        Public Property OfficeID As Integer
        Public Property OrganizationCode As String
        Public Property DocumentPath As String
        Public Property UnmanagedPath As String
        Public Property DirectoryTemplateKey As Integer
        Public Property MELRILIXClientID As String
        ''' <summary>
        ''' Each tax client ID entry carries its own RowState, so one list can mix new and changed
        ''' entries.
        ''' </summary>
        Public Property MELRILIXClientIDList As MELRILIXClientIDEntityList
        Public Property Memo As ClientMemoEntity
        ''' <summary>
        ''' This list property starts as Nothing until it is set or deserialized.
        ''' </summary>
        Public Property udfList As UDFValueEntityList
        ''' <summary>Disk space the client's documents take.</summary>
        Public Property DiskCost As Double
    End Class

    Public Class ClientMemoEntity
        Public Property ClientGUID As String
    End Class

    Public Class UDFValueEntity
        Public Property ClientGUID As String
    End Class

    Public Class UDFValueEntityList
        Inherits List(Of UDFValueEntity)
    End Class

    ''' <summary>
    ''' Each list class derives from List(Of T), so XmlSerializer writes one child element per item
    ''' under the list's root.
    ''' </summary>
    Public Class ClientDocumentEntityList
        Inherits List(Of ClientDocumentEntity)
    End Class

    Public Class ClientTypeEntity
        Public Property ClientTypeKey As Integer
        Public Property Description As String
    End Class

    Public Class ClientTypeEntityList
        Inherits List(Of ClientTypeEntity)
    End Class

    Public Class CountryEntity
        Public Property CountryKey As String
        Public Property CountryName As String
    End Class

    Public Class CountryList
        Inherits List(Of CountryEntity)
    End Class

    Public Class StateEntity
        Public Property StateKey As String
        Public Property StateName As String
    End Class

    Public Class StateList
        Inherits List(Of StateEntity)
    End Class

    ''' <summary>A folder entry of a client's directory template.</summary>
    Public Class ClientFolderEntity
        Public Property ClientGUID As String
        Public Property DirectoryName As String
        Public Property IsCaseware As Boolean
    End Class

    ''' <summary>A tax client ID of a client; TaxType is P, G or B.</summary>
    Public Class MELRILIXClientIDEntity
        ''' <summary>
        ''' This holds the tax client ID text; TaxType classifies it.
        ''' </summary>
        Public Property MELRILIXClientID As String
        Public Property TaxType As String
        Public Property DefaultMELRILIXClientID As Boolean
        ''' <summary>
        ''' An entry whose RowState is never set defaults to Insert, the enum's 0 value.
        ''' </summary>
        Public Property RowState As RowState
        Public Property ClientGUID As String
    End Class

    Public Class MELRILIXClientIDEntityList
        Inherits List(Of MELRILIXClientIDEntity)
    End Class

    Public Class ClientGroupEntity
        Public Property ClientGroupGUID As String
        Public Property Name As String
        Public Property AccountID As Integer
        Public Property OrganizationCode As String
        Public Property OfficeID As Integer
        ''' <summary>
        ''' Each member entry pairs a client GUID with the group GUID and carries its own RowState.
        ''' </summary>
        Public Property GroupMemberList As ClientGroupMemberList
    End Class

    Public Class ClientGroupList
        Inherits List(Of ClientGroupEntity)
    End Class

    Public Class ClientGroupMemberEntity
        Public Property ClientGUID As String
        Public Property ClientGroupGUID As String
        ''' <summary>
        ''' This marks, per membership, whether a save inserts the member or treats it as modified.
        ''' </summary>
        Public Property RowState As RowState
    End Class

    Public Class ClientGroupMemberList
        Inherits List(Of ClientGroupMemberEntity)
    End Class

    ''' <summary>Disk space a company (organization and office) uses, in KB.</summary>
    Public Class CompanyStorageEntity
        Public Property OrganizationCode As String
        Public Property OfficeID As Integer
        ''' <summary>
        ''' This value is in KB, while GlobalStorageEntity sizes are in MB. To compare them, divide
        ''' by 1024; 2048 KB, for example, is 2 MB.
        ''' </summary>
        Public Property DiskSpaceUsed As Double
    End Class

    Public Class CompanyStorageList
        Inherits List(Of CompanyStorageEntity)

        Public Function FindEntityByCompanyCodeandOfficeID(ByVal organizationCode As String, ByVal officeID As Integer) As CompanyStorageEntity
            ' Find returns the first entity matching both values, or Nothing when none matches.
            ' Later duplicates are never returned. A search for ("ABC", 2), for example, skips an
            ' entry for ("ABC", 1).
            Return Find(Function(e) e.OrganizationCode = organizationCode AndAlso e.OfficeID = officeID)
        End Function
    End Class

    ''' <summary>A client published to the client portal.</summary>
    Public Class PublishClientEntity
        Public Property ClientGUID As String
        Public Property ClientID As String
        Public Property ClientName As String
        Public Property OrganizationCode As String
        ''' <summary>Disk space the client takes, in MB.</summary>
        Public Property DiskCost As Double
        ''' <summary>
        ''' The publish state is kept as a plain Integer, not as an enum.
        ''' </summary>
        Public Property PublishCode As Integer
        Public Property ClientArea As Boolean
        ''' <summary>
        ''' The client area folder is a separate string from the ClientArea flag.
        ''' </summary>
        Public Property Clientareadir As String
    End Class

    Public Class PublishClientList
        Inherits List(Of PublishClientEntity)
    End Class

    Public Class PublishClientCreateEntity
        Public Property OrganizationCode As String
        ''' <summary>
        ''' This gives the folder path used when a client is published for the organization.
        ''' </summary>
        Public Property DirectoryPath As String
    End Class

    Public Class PublishCompanyCreateEntity
        Public Property OrganizationCode As String
    End Class

    Public Class PublishUserEntity
        Public Property UserID As String
        Public Property FirstName As String
        ''' <summary>
        ''' The password is held as a plain String property.
        ''' </summary>
        Public Property Password As String
    End Class

    Public Class PublishUserEntityList
        Inherits List(Of PublishUserEntity)
    End Class

    ''' <summary>
    ''' RelatedClientEntity links two clients by GUID, and the free-text Relationship describes the
    ''' link.
    ''' </summary>
    Public Class RelatedClientEntity
        Public Property ClientGUID As String
        Public Property RelatedClientGUID As String
        ''' <summary>
        ''' The relationship is stored as free text; no enum limits its values.
        ''' </summary>
        Public Property Relationship As String
    End Class

    Public Class RelatedClientList
        Inherits List(Of RelatedClientEntity)
    End Class

End Namespace
