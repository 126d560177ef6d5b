-- Storage areas, document versions, portal check-in files and the procedures that move a
-- client's documents between storage areas.

-- A storage area: a root folder for client documents; size and usage in bytes. The procedures
-- hand both out in MB, and a save receives the usage in bytes (ManageStorage multiplies by 1024 * 1024).
create table storage_area (
    serial_no      serial primary key,
    storage_name   varchar(50) not null,
    storage_path   varchar(250) not null,
    disk_size      double precision not null default 0,
    disk_size_used double precision not null default 0,
    account_id     int,
    office_id      int
);

-- The storage areas of a company (organization and office); storage_type '1' is the one in use,
-- storage_area_path the company's folder in it.
create table company_storage (
    organization_code varchar(15) not null,
    office_id         int not null,
    storage_type      varchar(1) not null default '1',
    storage_area_path varchar(250) not null,
    serial_no         int,
    storage_name      varchar(50),
    primary key (organization_code, office_id, storage_type)
);

-- The versions of a document: the file file_name in the folder static_path.
create table document_version (
    document_guid  uuid not null references document on delete cascade,
    version_number int not null,
    static_path    varchar(250) not null,
    file_name      varchar(200) not null,
    primary key (document_guid, version_number)
);

-- Files checked in through the client portal and waiting for approval.
create table portal_checkin_document (
    client_guid       uuid not null references client on delete cascade,
    document_guid     uuid not null,
    document_version  int not null,
    checkin_file_path varchar(250) not null,
    checkin_file_name varchar(200) not null
);

-- Files that a storage move failed to copy.
create table temp_manage_storage (
    client_guid   uuid not null,
    document_guid uuid not null,
    error_message varchar(400),
    version       int,
    document_name varchar(200),
    logged_at     timestamp not null default now()
);

-- The companies of an account's office with the disk space their clients use, in KB.
create function spdoc_getcompanystoragelist(accountid int, officeid int) returns text
language sql stable as $$
    select xmlelement(name "ArrayOfCompanyStorageEntity", xmlagg(xmlelement(name "CompanyStorageEntity",
               xmlforest(organization_code as "OrganizationCode", office_id as "OfficeID", used as "DiskSpaceUsed"))
               order by organization_code))::text
    from (select d.organization_code, d.office_id, sum(d.disk_cost) / 1024 as used
          from document_client d join client c using (client_guid)
          where c.account_id = accountid and d.office_id = officeid
          group by d.organization_code, d.office_id) companies;
$$;

create function spdoc_inserttempmanagestorage(clientguid uuid, documentguid uuid, errormessage text, version int, documentname text)
returns void language sql as $$
    insert into temp_manage_storage (client_guid, document_guid, error_message, version, document_name)
    values (clientguid, documentguid, errormessage, version, documentname);
$$;

create function spdoc_deletetempmanagestorage(clientguid uuid) returns void
language sql as $$
    delete from temp_manage_storage where client_guid = clientguid;
$$;

-- The client's folder becomes <new path>\<client GUID>, as Clients.Add writes it.
create function spdoc_newstoragepathupdate(clientguid uuid, newstoragepath text) returns void
language sql as $$
    update document_client set document_path = newstoragepath || '\' || client_guid::text, last_updated = now()
    where client_guid = clientguid;
$$;

-- Records the company's folder in use, with the serial number and name of its storage area.
create function spdoc_newcompanystorageupdate(organizationcode text, newstoragepath text, pathslno int, pathname text, officeid int)
returns void language sql as $$
    insert into company_storage (organization_code, office_id, storage_type, storage_area_path, serial_no, storage_name)
    values (organizationcode, officeid, '1', newstoragepath, pathslno, pathname)
    on conflict (organization_code, office_id, storage_type) do update
        set storage_area_path = excluded.storage_area_path, serial_no = excluded.serial_no, storage_name = excluded.storage_name;
$$;

-- Storage areas as GlobalStorageList, sizes in MB: all of them, or those of an account's office.
create function spdoc_storageareaget(accountid int default null, officeid int default null) returns text
language sql stable as $$
    select xmlelement(name "ArrayOfGlobalStorageEntity", xmlagg(xmlelement(name "GlobalStorageEntity",
               xmlforest(serial_no as "SerialNo", storage_name as "StorageName", storage_path as "StoragePath",
                         disk_size / 1048576 as "DiskSize", disk_size_used / 1048576 as "DiskSizeUsed"))
               order by serial_no))::text
    from storage_area
    where accountid is null or (account_id = accountid and office_id = officeid);
$$;

-- Saves the usage (in bytes) of the entries of a GlobalStorageList marked Modified.
create function spdoc_storageareaupdate(xmlinput text, userid text) returns void
language sql as $$
    update storage_area s set disk_size_used = (xpath('/GlobalStorageEntity/DiskSizeUsed/text()', e))[1]::text::double precision
    from unnest(xpath('/ArrayOfGlobalStorageEntity/GlobalStorageEntity[RowState="Modified"]', xmlinput::xml)) e
    where s.serial_no = (xpath('/GlobalStorageEntity/SerialNo/text()', e))[1]::text::int;
$$;

-- The storage areas of a company as StorageAreaList.
create function spdoc_storagearealistget(officeid int, organizationcode text) returns text
language sql stable as $$
    select xmlelement(name "ArrayOfStorageAreaEntity", xmlagg(xmlelement(name "StorageAreaEntity",
               xmlforest(storage_type as "StorageType", storage_area_path as "StorageAreaPath"))))::text
    from company_storage
    where office_id = officeid and organization_code = organizationcode;
$$;

create function spdoc_documentbyclientget(clientguid uuid) returns text
language sql stable as $$
    select xmlelement(name "ArrayOfDocumentMetaDataEntity", xmlagg(xmlelement(name "DocumentMetaDataEntity",
               xmlforest(document_guid as "DocumentGuid", type as "Type", status as "Status", static_path as "StaticPath",
                         in_caseware_folder as "InCasewareFolder"))))::text
    from document where client_guid = clientguid;
$$;

-- The versions of a document; version 0 gives all of them.
create function spdoc_documentversionget(documentguid uuid, version int) returns text
language sql stable as $$
    select xmlelement(name "ArrayOfDocumentVersionEntity", xmlagg(xmlelement(name "DocumentVersionEntity",
               xmlforest(version_number as "VersionNumber", static_path as "StaticPath", file_name as "FileName"))
               order by version_number))::text
    from document_version where document_guid = documentguid and (version = 0 or version_number = version);
$$;

create function spdoc_publishapprovaldocumentlistget(clientguid uuid) returns text
language sql stable as $$
    select xmlelement(name "ArrayOfPortalCheckInDocumentEntity", xmlagg(xmlelement(name "PortalCheckInDocumentEntity",
               xmlforest(document_guid as "DocumentGuid", document_version as "DocumentVersion",
                         checkin_file_path as "PortalCheckInFilePath", checkin_file_name as "PortalCheckInFileName"))))::text
    from portal_checkin_document where client_guid = clientguid;
$$;
