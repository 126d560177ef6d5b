-- Client lists and lookups (issue 5): the remaining procedures of ClientDALC.

-- Clients marked as projects; spDOC_ClientList lists only these when its project filter is on.
alter table document_client add column is_project boolean not null default false;

-- Client entity types (individual, corporation, ...).
create table client_type (
    client_type_key int primary key,
    description     varchar(50) not null
);

create table country (
    country_key  varchar(10) primary key,
    country_name varchar(50) not null
);

create table state_province (
    country_key varchar(10) not null references country,
    state_key   varchar(10) not null,
    state_name  varchar(50) not null,
    primary key (country_key, state_key)
);

-- Folder entries of a client (ClientFolderEntity).
create table client_directory (
    client_guid    uuid not null references client on delete cascade,
    directory_name varchar(250) not null,
    is_caseware    boolean not null default false
);

-- The client's folder entries; with caseware other than 0 only those marked CaseWare.
create function spdoc_clientdirectorytemplateget(clientguid text, caseware int) returns text language sql stable as $$
    select xmlelement(name "ArrayOfDirTemplateDetailEntity",
        xmlagg(xmlelement(name "DirTemplateDetailEntity",
                   xmlforest(directory_name as "DirectoryName", is_caseware as "IsCaseware"))
               order by directory_name))::text
    from client_directory
    where client_guid = clientguid::uuid and (caseware = 0 or is_caseware)
$$;

create function spdoc_client_dirinsert(xmlinput text) returns void language sql as $$
    insert into client_directory (client_guid, directory_name, is_caseware)
    select client_guid, directory_name, coalesce(is_caseware, false)
    from xmltable('/ClientFolderEntity' passing (xmlinput::xml) columns
             client_guid uuid path 'ClientGUID', directory_name text path 'DirectoryName',
             is_caseware boolean path 'IsCaseware') x
$$;

-- Number of clients of the organization's office and the name of its default directory template.
create function spdoc_clientscounttemplate(officeid int, organizationcode text,
                                           out clientscount int, out organizationtemplate text)
language sql stable as $$
    select (select count(*)::int from document_client
            where office_id = officeid and organization_code = organizationcode),
           coalesce((select template_name from directory_template
                     where organization_code = organizationcode and is_default
                     order by directory_template_key limit 1), '')
$$;

-- The given clients as XmlSerializer reads ClientDocumentEntityList (root ArrayOfClientDocumentEntity), by name.
create function client_list_xml(guids uuid[]) returns text language sql stable as $$
    select xmlelement(name "ArrayOfClientDocumentEntity",
        (select xmlagg(client_document_xml(c.client_guid) order by c.name1, c.client_id)
         from client c where c.client_guid = any (guids)))::text
$$;

-- Clients of the organization's office whose name is like the pattern ("Smi%", "%Smi%").
create function spdoc_clientlistget(organizationcode text, officeid int, clientname text) returns text
language sql stable as $$
    select client_list_xml(array(
        select c.client_guid from client c join document_client d on d.client_guid = c.client_guid
        where d.organization_code = organizationcode and d.office_id = officeid and c.name1 ilike clientname))
$$;

-- Clients of the organization's office whose ID and name contain (search type Contains) or begin
-- with (any other search type) the given text; empty text matches every client. The account
-- and client GUID arguments are taken but not used: the organization code already names the
-- account.
create function spdoc_clientlistbycliententityget(organizationcode text, officeid int, clientid text,
        clientname text, searchtype text, accountid int, clientguid uuid) returns text
language sql stable as $$
    select client_list_xml(array(
        select c.client_guid from client c join document_client d on d.client_guid = c.client_guid
        where d.organization_code = organizationcode and d.office_id = officeid
          and c.client_id ilike case when searchtype = 'Contains' then '%' else '' end || coalesce(clientid, '') || '%'
          and c.name1 ilike case when searchtype = 'Contains' then '%' else '' end || coalesce(clientname, '') || '%'))
$$;

-- As above with patterns made by the caller ("" = any ID) and without the clients whose GUIDs
-- are in the comma-separated exclusion list.
create function spdoc_clientlistbycliententityexcludeget(organizationcode text, officeid int, clientid text,
        clientname text, excludelist text) returns text
language sql stable as $$
    select client_list_xml(array(
        select c.client_guid from client c join document_client d on d.client_guid = c.client_guid
        where d.organization_code = organizationcode and d.office_id = officeid
          and (coalesce(clientid, '') = '' or c.client_id ilike clientid)
          and c.name1 ilike clientname
          and not exists (select from unnest(string_to_array(excludelist, ',')) e
                          where lower(trim(e)) = c.client_guid::text)))
$$;

-- Clients of the organization's office that are members of the group.
create function spdoc_clientlistbyclientgroupget(organizationcode text, officeid int, clientgroupguid uuid) returns text
language sql stable as $$
    select client_list_xml(array(
        select c.client_guid from client c join document_client d on d.client_guid = c.client_guid
        join client_group_member g on g.client_guid = c.client_guid and g.client_group_guid = clientgroupguid
        where d.organization_code = organizationcode and d.office_id = officeid))
$$;

-- The office's clients (only the projects when projectfilter is on) as one
-- ClientDocumentEntityList; no row when there is none.
create function spdoc_clientlist(officeid int, projectfilter boolean) returns setof text language sql stable as $$
    select client_list_xml(g) from (select array(
        select client_guid from document_client
        where office_id = officeid and (not projectfilter or is_project)) g) s
    where cardinality(g) > 0
$$;

create function spdoc_zcliententitylistget() returns text language sql stable as $$
    select xmlelement(name "ArrayOfClientTypeEntity",
        xmlagg(xmlelement(name "ClientTypeEntity",
                   xmlforest(client_type_key as "ClientTypeKey", description as "Description"))
               order by description))::text
    from client_type
$$;

create function spdoc_zcountrylistget() returns text language sql stable as $$
    select xmlelement(name "ArrayOfCountryEntity",
        xmlagg(xmlelement(name "CountryEntity",
                   xmlforest(country_key as "CountryKey", country_name as "CountryName"))
               order by country_name))::text
    from country
$$;

create function spdoc_zstateprovincelistget(country text) returns text language sql stable as $$
    select xmlelement(name "ArrayOfStateEntity",
        xmlagg(xmlelement(name "StateEntity",
                   xmlforest(state_key as "StateKey", state_name as "StateName"))
               order by state_name))::text
    from state_province
    where country_key = trim(country)
$$;

-- Clients of the account's organization office whose name contains (searchtype Contains) or
-- begins with the search text; all of them when it is NULL.
create function spdoc_clientlistgroupget(accountid int, organizationcode text, officeid int,
        clientnamesearch text, searchtype text) returns text
language sql stable as $$
    select client_list_xml(array(
        select c.client_guid from client c join document_client d on d.client_guid = c.client_guid
        where c.account_id = accountid and d.organization_code = organizationcode and d.office_id = officeid
          and (clientnamesearch is null
               or c.name1 ilike case when searchtype = 'Contains' then '%' else '' end || clientnamesearch || '%')))
$$;

-- One row per client of the office changed at or after the given time: its ClientDocumentEntity XML.
create function spdoc_clientlistgetbylastupdateddate(officeid int, lastupdatedate timestamp) returns setof text
language sql stable as $$
    select client_document_xml(c.client_guid)::text
    from client c join document_client d on d.client_guid = c.client_guid
    where d.office_id = officeid and greatest(c.last_updated, d.last_updated) >= lastupdatedate
    order by c.name1
$$;
