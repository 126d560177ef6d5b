Namespace Organization

    ''' <summary>A named setting of an organization, such as SysDefTaxType.</summary>
    Public Class OrganizationConfigurationEntity
        Public Property OrganizationCode As String
        Public Property ConfigurationName As String
        Public Property ConfigurationValue As String
    End Class

    Public Class OrganizationConfigurationList
        Inherits List(Of OrganizationConfigurationEntity)

        Public Function FindEntityByConfigName(ByVal configurationName As String) As OrganizationConfigurationEntity
            Return Find(Function(e) e.ConfigurationName = configurationName)
        End Function
    End Class

    ''' <summary>Where and as whom index server catalogs are created.</summary>
    Public Class CatalogEntity
        Public Property WebserviceURL As String
        Public Property Server As String
        Public Property Location As String
        Public Property UserID As String
        Public Property Password As String
    End Class

    ''' <summary>A storage area of a company; StorageType "1" marks the one in use.</summary>
    Public Class StorageAreaEntity
        Public Property StorageType As String
        Public Property StorageAreaPath As String
    End Class

    Public Class StorageAreaList
        Inherits List(Of StorageAreaEntity)
    End Class

End Namespace
