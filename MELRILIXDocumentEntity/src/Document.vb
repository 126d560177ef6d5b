Namespace Document

    Public Class DocumentMetaDataEntity
        Public Property DocumentGuid As String
        Public Property Type As String
        Public Property Status As String
        Public Property StaticPath As String
        Public Property InCasewareFolder As Boolean
    End Class

    ''' <summary>
    ''' Each list class in this namespace adds no members to List(Of T).
    ''' </summary>
    Public Class DocumentMetaDataEntityList
        Inherits List(Of DocumentMetaDataEntity)
    End Class

    ''' <summary>
    ''' Has its own StaticPath beside VersionNumber and FileName, apart from the StaticPath on
    ''' DocumentMetaDataEntity; neither class refers to the other.
    ''' </summary>
    Public Class DocumentVersionEntity
        Public Property VersionNumber As Integer
        Public Property StaticPath As String
        Public Property FileName As String
    End Class

    Public Class DocumentVersionEntityList
        Inherits List(Of DocumentVersionEntity)
    End Class

    ''' <summary>A file checked in through the client portal and waiting for approval.</summary>
    Public Class PortalCheckInDocumentEntity
        ''' <summary>
        ''' DocumentGuid and DocumentVersion have the same types as
        ''' DocumentMetaDataEntity.DocumentGuid and DocumentVersionEntity.VersionNumber.
        ''' </summary>
        Public Property DocumentGuid As String
        Public Property DocumentVersion As Integer
        Public Property PortalCheckInFilePath As String
        Public Property PortalCheckInFileName As String
    End Class

    Public Class PortalCheckInDocumentEntityList
        Inherits List(Of PortalCheckInDocumentEntity)
    End Class

End Namespace
