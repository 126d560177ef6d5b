-- spDOC_DocumentClientUpdate: saves a client's document record from ClientDocumentEntity XML and
-- adds the tax client IDs marked Insert.
create function spdoc_documentclientupdate(xmlinput text, userid text) returns void
language plpgsql as $$
declare
    doc   xml := xmlinput::xml;
    guid  uuid := (xpath('/ClientDocumentEntity/ClientGUID/text()', doc))[1]::text::uuid;
    entry xml;
begin
    update document_client
       set document_path      = coalesce((xpath('/ClientDocumentEntity/DocumentPath/text()', doc))[1]::text, document_path),
           unmanaged_path     = (xpath('/ClientDocumentEntity/UnmanagedPath/text()', doc))[1]::text,
           melrilix_client_id = coalesce((xpath('/ClientDocumentEntity/MELRILIXClientID/text()', doc))[1]::text, ''),
           last_updated       = now()
     where client_guid = guid;
    foreach entry in array xpath('/ClientDocumentEntity/MELRILIXClientIDList/MELRILIXClientIDEntity[RowState="Insert"]', doc) loop
        insert into melrilix_client_id (client_guid, melrilix_client_id, tax_type, is_default)
        values (guid, (xpath('/MELRILIXClientIDEntity/MELRILIXClientID/text()', entry))[1]::text,
                trim((xpath('/MELRILIXClientIDEntity/TaxType/text()', entry))[1]::text),
                coalesce((xpath('/MELRILIXClientIDEntity/DefaultMELRILIXClientID/text()', entry))[1]::text = 'true', false))
        on conflict do nothing;
    end loop;
end;
$$;
