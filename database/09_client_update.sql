-- spDOC_DocumentClientUpdate: saves a client's document record from ClientDocumentEntity XML and
-- adds the tax client IDs marked Insert.
create function spdoc_documentclientupdate(xmlinput text, userid text) returns void language plpgsql as $$
begin
    update document_client d
       set document_path = coalesce(x.document_path, d.document_path), unmanaged_path = coalesce(x.unmanaged_path, ''),
           melrilix_client_id = coalesce(x.melrilix_client_id, ''), last_updated = now()
      from xmltable('/ClientDocumentEntity' passing (xmlinput::xml) columns
               client_guid uuid path 'ClientGUID', document_path text path 'DocumentPath',
               unmanaged_path text path 'UnmanagedPath', melrilix_client_id text path 'MELRILIXClientID') x
     where d.client_guid = x.client_guid;
    insert into melrilix_client_id (client_guid, melrilix_client_id, tax_type, is_default)
    select x.client_guid, trim(m.melrilix_client_id), trim(m.tax_type), coalesce(m.is_default, false)
    from xmltable('/ClientDocumentEntity' passing (xmlinput::xml) columns client_guid uuid path 'ClientGUID') x,
         xmltable('/ClientDocumentEntity/MELRILIXClientIDList/MELRILIXClientIDEntity[RowState="Insert"]' passing (xmlinput::xml) columns
             melrilix_client_id text path 'MELRILIXClientID', tax_type text path 'TaxType',
             is_default boolean path 'DefaultMELRILIXClientID') m(melrilix_client_id, tax_type, is_default)
    on conflict do nothing;
end
$$;
