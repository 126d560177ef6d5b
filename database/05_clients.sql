-- Adding, reading and deleting clients (issue 4): organization settings, directory templates,
-- the CCDB2 record and the procedures behind Clients.Add, Clients.Delete and the tax client IDs.

-- Named settings of an organization, such as SysDefTaxType ("Pfx Tax", "Gfx Tax", "Pfx and Gfx Tax").
create table organization_configuration (
    organization_code   varchar(15) not null,
    configuration_name  varchar(50) not null,
    configuration_value varchar(250) not null default '',
    primary key (organization_code, configuration_name)
);

-- Directory templates of an organization; the default one is the organization's template.
create table directory_template (
    directory_template_key serial primary key,
    organization_code      varchar(15) not null,
    template_name          varchar(52) not null,
    is_default             boolean not null default false
);

-- The folders of a template; directory_name may be nested ("Audit\Work").
create table directory_template_detail (
    directory_template_key int not null references directory_template on delete cascade,
    sort_order             int not null default 0,
    directory_name         varchar(250) not null,
    is_caseware            boolean not null default false
);

-- The client's record in CCDB2: its client ID and default tax client ID.
create table client_ccdb2 (
    client_guid        uuid primary key references client on delete cascade,
    client_id          varchar(12) not null,
    melrilix_client_id varchar(20) not null default '',
    created            timestamp not null default now()
);

-- A client document record as XmlSerializer reads ClientDocumentEntity.
create function client_document_xml(guid uuid) returns xml language sql stable as $$
    select xmlelement(name "ClientDocumentEntity",
        xmlforest(c.client_guid as "ClientGUID", c.client_id as "ClientID", c.name1 as "Name1",
                  c.account_id as "AccountID", d.office_id as "OfficeID",
                  d.organization_code as "OrganizationCode", d.document_path as "DocumentPath",
                  d.unmanaged_path as "UnmanagedPath", d.directory_template_key as "DirectoryTemplateKey",
                  d.melrilix_client_id as "MELRILIXClientID"),
        xmlelement(name "MELRILIXClientIDList",
            (select xmlagg(xmlelement(name "MELRILIXClientIDEntity",
                        xmlforest(m.melrilix_client_id as "MELRILIXClientID", m.tax_type as "TaxType",
                                  m.is_default as "DefaultMELRILIXClientID", m.client_guid as "ClientGUID"))
                    order by m.tax_type, m.melrilix_client_id)
             from melrilix_client_id m where m.client_guid = c.client_guid)),
        xmlforest(d.disk_cost as "DiskCost"))
    from client c join document_client d on d.client_guid = c.client_guid
    where c.client_guid = guid
$$;

create function spdoc_documentclientget(clientguid uuid) returns text language sql stable as $$
    select client_document_xml(clientguid)::text
$$;

-- True when another client of the account already has the client ID.
create function spdoc_clientidexists(clientid text, clientguid uuid, accountid int) returns boolean
language sql stable as $$
    select exists (select from client
                   where account_id = accountid and client_guid <> clientguid
                     and lower(trim(client_id)) = lower(trim(clientid)))
$$;

-- Inserts a client from ClientEntity XML; returns <Clients ClientGUID="..."/> or <Error>...</Error>.
create function spcmn_clientinsert(xmlinput text, loginuserid text) returns text language plpgsql as $$
declare
    guid uuid := gen_random_uuid();
begin
    insert into client (client_guid, account_id, client_id, name1, primary_email, created_by)
    select guid, x.account_id, x.client_id, x.name1, x.primary_email, loginuserid
    from xmltable('/ClientEntity' passing (xmlinput::xml) columns
             account_id int path 'AccountID', client_id text path 'commonInfo/id/NewId',
             name1 text path 'commonInfo/Name1', primary_email text path 'commonInfo/PrimaryEmail') x;
    return xmlelement(name "Clients", xmlattributes(guid as "ClientGUID"))::text;
exception when others then
    return xmlelement(name "Error", sqlerrm)::text;
end
$$;

-- Stores the document record and the tax client IDs of a ClientDocumentEntity.
create function spdoc_documentclientinsert(xmlinput text, userid text) returns void language plpgsql as $$
begin
    insert into document_client (client_guid, organization_code, office_id, document_path, unmanaged_path,
                                 directory_template_key, melrilix_client_id, disk_cost)
    select x.client_guid, x.organization_code, coalesce(x.office_id, 0), x.document_path, coalesce(x.unmanaged_path, ''),
           coalesce(x.directory_template_key, 0), coalesce(x.melrilix_client_id, ''), coalesce(x.disk_cost, 0)
    from xmltable('/ClientDocumentEntity' passing (xmlinput::xml) columns
             client_guid uuid path 'ClientGUID', organization_code text path 'OrganizationCode',
             office_id int path 'OfficeID', document_path text path 'DocumentPath',
             unmanaged_path text path 'UnmanagedPath', directory_template_key int path 'DirectoryTemplateKey',
             melrilix_client_id text path 'MELRILIXClientID', disk_cost float8 path 'DiskCost') x;
    insert into melrilix_client_id (client_guid, melrilix_client_id, tax_type, is_default)
    select x.client_guid, trim(x.melrilix_client_id), trim(x.tax_type), coalesce(x.is_default, false)
    from xmltable('/ClientDocumentEntity/MELRILIXClientIDList/MELRILIXClientIDEntity' passing (xmlinput::xml) columns
             client_guid uuid path 'ClientGUID', melrilix_client_id text path 'MELRILIXClientID',
             tax_type text path 'TaxType', is_default boolean path 'DefaultMELRILIXClientID') x;
end
$$;

create function spdoc_clientccdb2_insert(clientguid uuid) returns void language sql as $$
    insert into client_ccdb2 (client_guid, client_id, melrilix_client_id)
    select c.client_guid, c.client_id, d.melrilix_client_id
    from client c join document_client d on d.client_guid = c.client_guid
    where c.client_guid = clientguid
$$;

-- Deletes a client and all that hangs on it, unless it still has documents.
create function spdoc_documentclientdelete(clientguid uuid) returns void language plpgsql as $$
begin
    if exists (select from document where client_guid = clientguid) then
        raise exception 'The client cannot be deleted because it still has documents.' using errcode = '99999';
    end if;
    delete from client where client_guid = clientguid;
end
$$;

-- The client's tax client IDs, all of them or those of one tax type.
create function spdoc_melrilixclientidlistget(clientguid uuid, taxtype text) returns text language sql stable as $$
    select xmlelement(name "ArrayOfMELRILIXClientIDEntity",
        xmlagg(xmlelement(name "MELRILIXClientIDEntity",
                   xmlforest(melrilix_client_id as "MELRILIXClientID", tax_type as "TaxType",
                             is_default as "DefaultMELRILIXClientID", client_guid as "ClientGUID"))
               order by tax_type, melrilix_client_id))::text
    from melrilix_client_id
    where client_guid = clientguid and (coalesce(taxtype, '') = '' or tax_type = taxtype)
$$;

-- The entries of the list whose ID another client of the account already has, with the same
-- tax type or where either is B; ClientGUID is that other client.
create function spdoc_melrilixclientidexists(xmlinput text, accountid int) returns text language sql stable as $$
    select xmlelement(name "ArrayOfMELRILIXClientIDEntity",
        xmlagg(xmlelement(name "MELRILIXClientIDEntity",
                   xmlforest(m.melrilix_client_id as "MELRILIXClientID", m.tax_type as "TaxType",
                             m.client_guid as "ClientGUID"))))::text
    from xmltable('/*/MELRILIXClientIDEntity' passing (xmlinput::xml) columns
             melrilix_client_id text path 'MELRILIXClientID', tax_type text path 'TaxType',
             client_guid uuid path 'ClientGUID') x
    join melrilix_client_id m on m.melrilix_client_id = trim(x.melrilix_client_id)
        and (m.tax_type = trim(x.tax_type) or 'B' in (m.tax_type, trim(x.tax_type)))
        and m.client_guid is distinct from x.client_guid
    join client c on c.client_guid = m.client_guid and c.account_id = accountid
$$;

-- Fills ConfigurationValue of each requested entry of an OrganizationConfigurationList ('' when unset).
create function spdoc_organizationconfigurationget(xmlinput text) returns text language sql stable as $$
    select xmlelement(name "ArrayOfOrganizationConfigurationEntity",
        xmlagg(xmlelement(name "OrganizationConfigurationEntity",
                   xmlforest(x.organization_code as "OrganizationCode", x.configuration_name as "ConfigurationName",
                             coalesce(o.configuration_value, '') as "ConfigurationValue"))))::text
    from xmltable('/*/OrganizationConfigurationEntity' passing (xmlinput::xml) columns
             organization_code text path 'OrganizationCode', configuration_name text path 'ConfigurationName') x
    left join organization_configuration o
        on o.organization_code = x.organization_code and o.configuration_name = x.configuration_name
$$;

-- The folders of a directory template.
create function spdoc_directorytemplatedetailget(directorytemplatekey int) returns text language sql stable as $$
    select xmlelement(name "ArrayOfDirTemplateDetailEntity",
        xmlagg(xmlelement(name "DirTemplateDetailEntity",
                   xmlforest(directory_name as "DirectoryName", is_caseware as "IsCaseware"))
               order by sort_order, directory_name))::text
    from directory_template_detail
    where directory_template_key = directorytemplatekey
$$;
