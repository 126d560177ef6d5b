' Wraps the index server's SOAP web service so callers can create a catalog and add, delete or
' move indexed folders on a remote machine. Each operation can be called three ways: a blocking
' Invoke, a Begin/End pair around an IAsyncResult, or an XxxAsync call that reports back through
' an XxxCompleted event. On the event path, XxxAsync creates a SendOrPostCallback once and passes
' it to InvokeAsync, and the matching OnXxxOperationCompleted rewraps the result as
' AsyncCompletedEventArgs. The shadowed Url and UseDefaultCredentials share one flag, so default
' credentials turned on for a localhost address are dropped when the URL moves to another host.
Namespace IndexServerAdmin
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Web.Services.WebServiceBindingAttribute(Name:="IndexServerSoap", [Namespace]:="http://tempuri.org/MELRILIX.Document.WordSearchWS/IndexServer")> _
    Partial Public Class IndexServer
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Each of these four callback fields starts as Nothing and is filled on the first XxxAsync
        ''' call for its operation. Later calls reuse the same delegate.
        ''' </summary>
        Private CreateCatalogOperationCompleted As System.Threading.SendOrPostCallback

        Private AddIndexingFoldersOperationCompleted As System.Threading.SendOrPostCallback

        Private DeleteIndexingFoldersOperationCompleted As System.Threading.SendOrPostCallback

        Private MoveIndexingFoldersOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' False only when the constructor itself turned default credentials on for a localhost
        ''' URL. It becomes True whenever a caller assigns UseDefaultCredentials, or when the
        ''' starting URL is remote. The Url setter reads it to decide whether credentials may be
        ''' reset.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean

        '''<remarks/>
        Public Sub New()
            MyBase.New()
            ' This assignment goes through the shadowed Url setter. The base URL is still Nothing
            ' at this point, so IsLocalFileSystemWebService returns False and credentials are left
            ' alone.
            Me.Url = "http://indexserver.example/melrilix.document.wordsearchws/IndexServer.asmx"
            ' For the default address the host is not localhost, so the check returns False and
            ' the Else branch runs. Only a localhost URL on port 1024 or higher takes the first
            ' branch.
            If (Me.IsLocalFileSystemWebService(Me.Url) = True) Then
                Me.UseDefaultCredentials = True
                ' Setting UseDefaultCredentials through the shadowed property marks it explicit.
                ' The flag is cleared right after to record that the constructor, not the caller,
                ' made the choice.
                Me.useDefaultCredentialsSetExplicitly = False
            Else
                ' With a remote starting URL, later Url changes never touch the credential
                ' setting.
                Me.useDefaultCredentialsSetExplicitly = True
            End If
        End Sub

        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set(ByVal value As String)
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = True) _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = False)) _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = False)) Then
                    ' This writes to the base property directly, so the flag stays False and is
                    ' not marked explicit.
                    MyBase.UseDefaultCredentials = False
                End If
                ' The URL is stored only after the check, because the check must see the old value
                ' in MyBase.Url.
                MyBase.Url = value
            End Set
        End Property

        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set(ByVal value As Boolean)
                MyBase.UseDefaultCredentials = value
                ' Any assignment marks the setting as explicit, including assigning False, so the
                ' Url setter will no longer override it.
                Me.useDefaultCredentialsSetExplicitly = True
            End Set
        End Property

        '''<remarks/>
        Public Event CreateCatalogCompleted As CreateCatalogCompletedEventHandler

        '''<remarks/>
        Public Event AddIndexingFoldersCompleted As AddIndexingFoldersCompletedEventHandler

        '''<remarks/>
        Public Event DeleteIndexingFoldersCompleted As DeleteIndexingFoldersCompletedEventHandler

        '''<remarks/>
        Public Event MoveIndexingFoldersCompleted As MoveIndexingFoldersCompletedEventHandler

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/MELRILIX.Document.WordSearchWS/IndexServer/CreateCatalog", RequestNamespace:="http://tempuri.org/MELRILIX.Document.WordSearchWS/IndexServer", ResponseNamespace:="http://tempuri.org/MELRILIX.Document.WordSearchWS/IndexServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Sub CreateCatalog(ByVal MachineName As String, ByVal CatalogName As String, ByVal CatalogLocation As String, ByVal PathToIndex As String, ByVal UserIDForPathtoIndex As String, ByVal Password As String)
            ' The values are sent by position, so their order must match the parameters of the
            ' SOAP method. The call blocks until the response arrives, and a SOAP fault or
            ' transport failure is thrown here.
            Me.Invoke("CreateCatalog", New Object() {MachineName, CatalogName, CatalogLocation, PathToIndex, UserIDForPathtoIndex, Password})
        End Sub

        '''<remarks/>
        Public Function BeginCreateCatalog(ByVal MachineName As String, ByVal CatalogName As String, ByVal CatalogLocation As String, ByVal PathToIndex As String, ByVal UserIDForPathtoIndex As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The returned IAsyncResult must later be passed to EndCreateCatalog to finish the
            ' call and observe its outcome.
            Return Me.BeginInvoke("CreateCatalog", New Object() {MachineName, CatalogName, CatalogLocation, PathToIndex, UserIDForPathtoIndex, Password}, callback, asyncState)
        End Function

        '''<remarks/>
        Public Sub EndCreateCatalog(ByVal asyncResult As System.IAsyncResult)
            ' EndInvoke waits for the call if it is still running and rethrows any failure it hit.
            Me.EndInvoke(asyncResult)
        End Sub

        '''<remarks/>
        Public Overloads Sub CreateCatalogAsync(ByVal MachineName As String, ByVal CatalogName As String, ByVal CatalogLocation As String, ByVal PathToIndex As String, ByVal UserIDForPathtoIndex As String, ByVal Password As String)
            ' Passes Nothing as userState, so the completion event receives a Nothing UserState.
            Me.CreateCatalogAsync(MachineName, CatalogName, CatalogLocation, PathToIndex, UserIDForPathtoIndex, Password, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub CreateCatalogAsync(ByVal MachineName As String, ByVal CatalogName As String, ByVal CatalogLocation As String, ByVal PathToIndex As String, ByVal UserIDForPathtoIndex As String, ByVal Password As String, ByVal userState As Object)
            ' The delegate is created lazily and then kept, so repeated calls share one callback.
            If (Me.CreateCatalogOperationCompleted Is Nothing) Then
                Me.CreateCatalogOperationCompleted = AddressOf Me.OnCreateCatalogOperationCompleted
            End If
            ' InvokeAsync returns at once. userState is echoed in the completion arguments and is
            ' the key CancelAsync uses to find this call.
            Me.InvokeAsync("CreateCatalog", New Object() {MachineName, CatalogName, CatalogLocation, PathToIndex, UserIDForPathtoIndex, Password}, Me.CreateCatalogOperationCompleted, userState)
        End Sub

        Private Sub OnCreateCatalogOperationCompleted(ByVal arg As Object)
            ' This reads the backing field VB generates for the CreateCatalogCompleted event. With
            ' no handler attached, the completion is dropped, including any error it carries.
            If (Not (Me.CreateCatalogCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The service method returns nothing, so only the error, the cancelled flag and
                ' the user state are passed on to handlers.
                RaiseEvent CreateCatalogCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/MELRILIX.Document.WordSearchWS/IndexServer/AddIndexingFolders", RequestNamespace:="http://tempuri.org/MELRILIX.Document.WordSearchWS/IndexServer", ResponseNamespace:="http://tempuri.org/MELRILIX.Document.WordSearchWS/IndexServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Sub AddIndexingFolders(ByVal MachineName As String, ByVal CatalogName As String, ByVal PathToIndex As String, ByVal UserIDForPathtoIndex As String, ByVal Password As String)
            ' Same blocking pattern as CreateCatalog, but with five values. There is no catalog
            ' location, because the catalog is expected to exist already.
            Me.Invoke("AddIndexingFolders", New Object() {MachineName, CatalogName, PathToIndex, UserIDForPathtoIndex, Password})
        End Sub

        '''<remarks/>
        Public Function BeginAddIndexingFolders(ByVal MachineName As String, ByVal CatalogName As String, ByVal PathToIndex As String, ByVal UserIDForPathtoIndex As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Must be paired with EndAddIndexingFolders on the returned IAsyncResult.
            Return Me.BeginInvoke("AddIndexingFolders", New Object() {MachineName, CatalogName, PathToIndex, UserIDForPathtoIndex, Password}, callback, asyncState)
        End Function

        '''<remarks/>
        Public Sub EndAddIndexingFolders(ByVal asyncResult As System.IAsyncResult)
            Me.EndInvoke(asyncResult)
        End Sub

        '''<remarks/>
        Public Overloads Sub AddIndexingFoldersAsync(ByVal MachineName As String, ByVal CatalogName As String, ByVal PathToIndex As String, ByVal UserIDForPathtoIndex As String, ByVal Password As String)
            ' Passes Nothing as userState, so the call cannot be told apart from others in the
            ' completion event.
            Me.AddIndexingFoldersAsync(MachineName, CatalogName, PathToIndex, UserIDForPathtoIndex, Password, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub AddIndexingFoldersAsync(ByVal MachineName As String, ByVal CatalogName As String, ByVal PathToIndex As String, ByVal UserIDForPathtoIndex As String, ByVal Password As String, ByVal userState As Object)
            ' Created lazily on the first asynchronous call, like the CreateCatalog callback.
            If (Me.AddIndexingFoldersOperationCompleted Is Nothing) Then
                Me.AddIndexingFoldersOperationCompleted = AddressOf Me.OnAddIndexingFoldersOperationCompleted
            End If
            ' The value order here must stay the same as in AddIndexingFolders and
            ' BeginAddIndexingFolders, because the framework maps values by position.
            Me.InvokeAsync("AddIndexingFolders", New Object() {MachineName, CatalogName, PathToIndex, UserIDForPathtoIndex, Password}, Me.AddIndexingFoldersOperationCompleted, userState)
        End Sub

        Private Sub OnAddIndexingFoldersOperationCompleted(ByVal arg As Object)
            ' With no AddIndexingFoldersCompleted handler, the result, and any error in it, is
            ' discarded.
            If (Not (Me.AddIndexingFoldersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AddIndexingFoldersCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/MELRILIX.Document.WordSearchWS/IndexServer/DeleteIndexingFolders", RequestNamespace:="http://tempuri.org/MELRILIX.Document.WordSearchWS/IndexServer", ResponseNamespace:="http://tempuri.org/MELRILIX.Document.WordSearchWS/IndexServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Sub DeleteIndexingFolders(ByVal MachineName As String, ByVal CatalogName As String, ByVal PathToRemove As String)
            ' Only three values are sent. Removing a path takes no user ID or password, unlike
            ' adding or moving.
            Me.Invoke("DeleteIndexingFolders", New Object() {MachineName, CatalogName, PathToRemove})
        End Sub

        '''<remarks/>
        Public Function BeginDeleteIndexingFolders(ByVal MachineName As String, ByVal CatalogName As String, ByVal PathToRemove As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Must be finished with EndDeleteIndexingFolders, which rethrows any failure.
            Return Me.BeginInvoke("DeleteIndexingFolders", New Object() {MachineName, CatalogName, PathToRemove}, callback, asyncState)
        End Function

        '''<remarks/>
        Public Sub EndDeleteIndexingFolders(ByVal asyncResult As System.IAsyncResult)
            Me.EndInvoke(asyncResult)
        End Sub

        '''<remarks/>
        Public Overloads Sub DeleteIndexingFoldersAsync(ByVal MachineName As String, ByVal CatalogName As String, ByVal PathToRemove As String)
            Me.DeleteIndexingFoldersAsync(MachineName, CatalogName, PathToRemove, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub DeleteIndexingFoldersAsync(ByVal MachineName As String, ByVal CatalogName As String, ByVal PathToRemove As String, ByVal userState As Object)
            ' The callback field is filled once and reused on later delete calls.
            If (Me.DeleteIndexingFoldersOperationCompleted Is Nothing) Then
                Me.DeleteIndexingFoldersOperationCompleted = AddressOf Me.OnDeleteIndexingFoldersOperationCompleted
            End If
            ' userState travels with the request and comes back in the
            ' DeleteIndexingFoldersCompleted arguments.
            Me.InvokeAsync("DeleteIndexingFolders", New Object() {MachineName, CatalogName, PathToRemove}, Me.DeleteIndexingFoldersOperationCompleted, userState)
        End Sub

        Private Sub OnDeleteIndexingFoldersOperationCompleted(ByVal arg As Object)
            ' The event is raised only when a handler is attached. Otherwise the completion,
            ' including its error, goes unobserved.
            If (Not (Me.DeleteIndexingFoldersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DeleteIndexingFoldersCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/MELRILIX.Document.WordSearchWS/IndexServer/MoveIndexingFolders", RequestNamespace:="http://tempuri.org/MELRILIX.Document.WordSearchWS/IndexServer", ResponseNamespace:="http://tempuri.org/MELRILIX.Document.WordSearchWS/IndexServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Sub MoveIndexingFolders(ByVal MachineName As String, ByVal CatalogName As String, ByVal PathToIndex As String, ByVal PathToRemove As String, ByVal UserIDForPathtoIndex As String, ByVal Password As String)
            ' PathToIndex and PathToRemove go in one request, with the credentials for the new
            ' path. The order of the six values matches the method parameters.
            Me.Invoke("MoveIndexingFolders", New Object() {MachineName, CatalogName, PathToIndex, PathToRemove, UserIDForPathtoIndex, Password})
        End Sub

        '''<remarks/>
        Public Function BeginMoveIndexingFolders(ByVal MachineName As String, ByVal CatalogName As String, ByVal PathToIndex As String, ByVal PathToRemove As String, ByVal UserIDForPathtoIndex As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The caller finishes the call with EndMoveIndexingFolders, passing the returned
            ' IAsyncResult.
            Return Me.BeginInvoke("MoveIndexingFolders", New Object() {MachineName, CatalogName, PathToIndex, PathToRemove, UserIDForPathtoIndex, Password}, callback, asyncState)
        End Function

        '''<remarks/>
        Public Sub EndMoveIndexingFolders(ByVal asyncResult As System.IAsyncResult)
            Me.EndInvoke(asyncResult)
        End Sub

        '''<remarks/>
        Public Overloads Sub MoveIndexingFoldersAsync(ByVal MachineName As String, ByVal CatalogName As String, ByVal PathToIndex As String, ByVal PathToRemove As String, ByVal UserIDForPathtoIndex As String, ByVal Password As String)
            ' Uses a Nothing userState, so the call cannot be singled out later through
            ' CancelAsync.
            Me.MoveIndexingFoldersAsync(MachineName, CatalogName, PathToIndex, PathToRemove, UserIDForPathtoIndex, Password, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub MoveIndexingFoldersAsync(ByVal MachineName As String, ByVal CatalogName As String, ByVal PathToIndex As String, ByVal PathToRemove As String, ByVal UserIDForPathtoIndex As String, ByVal Password As String, ByVal userState As Object)
            ' Lazy creation of the callback, matching the other three operations.
            If (Me.MoveIndexingFoldersOperationCompleted Is Nothing) Then
                Me.MoveIndexingFoldersOperationCompleted = AddressOf Me.OnMoveIndexingFoldersOperationCompleted
            End If
            ' The completion is routed to OnMoveIndexingFoldersOperationCompleted through the
            ' stored delegate.
            Me.InvokeAsync("MoveIndexingFolders", New Object() {MachineName, CatalogName, PathToIndex, PathToRemove, UserIDForPathtoIndex, Password}, Me.MoveIndexingFoldersOperationCompleted, userState)
        End Sub

        Private Sub OnMoveIndexingFoldersOperationCompleted(ByVal arg As Object)
            ' With no MoveIndexingFoldersCompleted handler, nothing is reported back to the
            ' caller.
            If (Not (Me.MoveIndexingFoldersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent MoveIndexingFoldersCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Forwards to the base class, which finds the pending InvokeAsync call by its
            ' userState. That call then completes with Cancelled set in the event arguments.
            MyBase.CancelAsync(userState)
        End Sub

        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing) _
                        OrElse (url Is String.Empty)) Then
                ' Nothing and the empty string are treated as not local, so a first Url assignment
                ' from Nothing never resets credentials.
                Return False
            End If

            ' The URL must be absolute, or the Uri constructor throws. Because the Url setter
            ' calls this method before storing the new value, a malformed URL leaves the old value
            ' in place.
            Dim wsUri As System.Uri = New System.Uri(url)

            If ((wsUri.Port >= 1024) _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return True
            End If

            Return False
        End Function
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")> _
    Public Delegate Sub CreateCatalogCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")> _
    Public Delegate Sub AddIndexingFoldersCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")> _
    Public Delegate Sub DeleteIndexingFoldersCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")> _
    Public Delegate Sub MoveIndexingFoldersCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

End Namespace
