Namespace Document.DAL

    ''' <summary>Base of the data access classes here: procedures that take and give entity XML.</summary>
    Public MustInherit Class DALCBase
        Inherits PfxBaseService

        ''' <summary>Runs a procedure that returns XML and reads it as T.</summary>
        Protected Function ReadXml(Of T)(ByVal spName As String, ByVal oParams As SqlParameter()) As T
            Dim oReader As XmlReader = Nothing
            Try
                oReader = ExecuteXmlReaderPfx(Connection.ConnectionString, spName, oParams)
                Return CType(New XmlSerializer(GetType(T)).Deserialize(oReader), T)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                End If
                CloseConnection()
            End Try
        End Function

        ''' <summary>The entity as XmlSerializer writes it, root element only.</summary>
        Protected Shared Function BuildXml(ByVal data As Object) As String
            Dim stream As New MemoryStream()
            Dim xmls As New XmlSerializer(data.GetType())
            xmls.Serialize(stream, data)
            stream.Position = 0
            Dim oReader As New XmlTextReader(stream)
            oReader.MoveToContent()
            BuildXml = oReader.ReadOuterXml()
            oReader.Close()
        End Function

        ''' <summary>A procedure parameter of the given type and value.</summary>
        Protected Shared Function Parameter(ByVal name As String, ByVal type As SqlDbType, ByVal value As Object) As SqlParameter
            Dim param As New SqlParameter(name, type)
            param.Value = value
            Return param
        End Function

    End Class

End Namespace
