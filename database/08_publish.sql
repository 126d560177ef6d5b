-- Client portal publishing: the publish records of a client (keyed on its GUID; publish_code is
-- the portal's code, used as the organization code of every portal record), the portal's
-- settings, security groups and users; the licensed disk space of each account and the e-mail
-- configuration of each organization's events.
-- XmlSerializer names a list class (no XmlRoot) "ArrayOf<item class>", e.g. ArrayOfPublishClientEntity.

create table cp_publish_client (
    publish_code      serial primary key,
    client_guid       uuid not null unique references client on delete cascade,
    client_id         varchar(12),
    client_name       varchar(45),
    organization_code varchar(15),
    disk_cost         double precision not null default 0,
    client_area       boolean not null default false,
    clientareadir     varchar(250)
);

-- The portal's company and client records, under the portal code.
create table cp_company (
    organization_code varchar(15) primary key
);

create table cp_client (
    organization_code varchar(15) primary key,
    directory_path    varchar(250)
);

-- Documents a portal holds for its client.
create table cp_document (
    document_guid     uuid primary key,
    client_guid       uuid not null,
    organization_code varchar(15) not null,
    document_name     varchar(200)
);

create table cp_file_apps (
    organization_code varchar(15) not null,
    account_id        int not null,
    file_extension    varchar(20) not null,
    application_name  varchar(100),
    primary key (organization_code, file_extension)
);

create table cp_system_config (
    organization_code   varchar(15) not null,
    configuration_name  varchar(50) not null,
    configuration_value varchar(250),
    primary key (organization_code, configuration_name)
);

create table cp_search_config (
    organization_code varchar(15) not null,
    search_name       varchar(50) not null,
    search_fields     varchar(500),
    primary key (organization_code, search_name)
);

create table cp_quick_search (
    organization_code varchar(15) primary key,
    search_fields     varchar(500)
);

create table cp_security_group (
    organization_code varchar(15) not null,
    group_code        varchar(50) not null,
    account_id        int not null,
    primary key (organization_code, group_code)
);

create table cp_user (
    user_id           varchar(64) primary key,
    first_name        varchar(64),
    password          varchar(64),
    organization_code varchar(15)
);

create table cp_user_group (
    user_id           varchar(64) not null references cp_user on delete cascade,
    organization_code varchar(15) not null,
    group_code        varchar(50) not null,
    account_id        int not null,
    primary key (user_id, organization_code, group_code)
);

-- Licensed disk space of an account, in MB.
create table account_disk_space (
    account_id int primary key,
    disk_space double precision not null
);

-- The message of one event of an organization; its subject and body hold smart tags such as
-- <Client Name>; recipients is a comma-separated list of addresses.
create table email_configuration (
    organization_code varchar(15) not null,
    event_type        varchar(50) not null,
    subject           varchar(250) not null,
    body              text not null,
    recipients        varchar(1000) not null,
    primary key (organization_code, event_type)
);

-- one publish record per PublishClientEntity; the serial gives the PublishCode.
create function spcp_clientportalpublishinsert(xmlinput text) returns void
language sql as $$
    insert into cp_publish_client (client_guid, client_id, client_name, organization_code, disk_cost, client_area, clientareadir)
    select x.client_guid, x.client_id, x.client_name, x.organization_code, x.disk_cost, x.client_area, coalesce(x.clientareadir, '')
    from xmltable('/ArrayOfPublishClientEntity/PublishClientEntity' passing (xmlinput::xml) columns
             client_guid uuid path 'ClientGUID', client_id text path 'ClientID', client_name text path 'ClientName',
             organization_code text path 'OrganizationCode', disk_cost double precision path 'DiskCost' default 0,
             client_area boolean path 'ClientArea' default false, clientareadir text path 'Clientareadir') x;
$$;

create function spcp_clientportalpublishupdate(xmlinput text) returns void
language sql as $$
    update cp_publish_client p
    set client_id = x.client_id, client_name = x.client_name, disk_cost = x.disk_cost,
        client_area = x.client_area, clientareadir = coalesce(x.clientareadir, '')
    from xmltable('/ArrayOfPublishClientEntity/PublishClientEntity' passing (xmlinput::xml) columns
             client_guid uuid path 'ClientGUID', client_id text path 'ClientID', client_name text path 'ClientName',
             disk_cost double precision path 'DiskCost' default 0, client_area boolean path 'ClientArea' default false,
             clientareadir text path 'Clientareadir') x
    where p.client_guid = x.client_guid;
$$;

create function spcp_clientportalpublishget(clientguid text) returns text
language sql stable as $$
    select xmlelement(name "ArrayOfPublishClientEntity", xmlagg(
               xmlelement(name "PublishClientEntity",
                   xmlforest(client_guid as "ClientGUID", client_id as "ClientID", client_name as "ClientName",
                             organization_code as "OrganizationCode", disk_cost as "DiskCost",
                             publish_code as "PublishCode", client_area as "ClientArea",
                             clientareadir as "Clientareadir"))))::text
    from cp_publish_client where client_guid = clientguid::uuid;
$$;

create function spcp_clientportalclientcreation(xmlinput text) returns void
language sql as $$
    insert into cp_client (organization_code, directory_path)
    values ((xpath('/PublishClientCreateEntity/OrganizationCode/text()', xmlinput::xml))[1]::text,
            (xpath('/PublishClientCreateEntity/DirectoryPath/text()', xmlinput::xml))[1]::text);
$$;

create function spcp_clientportalcompanycreation(xmlinput text) returns void
language sql as $$
    insert into cp_company (organization_code)
    values ((xpath('/PublishCompanyCreateEntity/OrganizationCode/text()', xmlinput::xml))[1]::text);
$$;

create function spcp_clientportaluserslistget(publishcode int) returns text
language sql stable as $$
    select xmlelement(name "ArrayOfPublishUserEntity", xmlagg(
               xmlelement(name "PublishUserEntity",
                   xmlforest(user_id as "UserID", first_name as "FirstName", password as "Password"))
               order by user_id))::text
    from cp_user where organization_code = publishcode::text;
$$;

create function spcp_clientportaldocumentexists(clientguid uuid, orgnizationcode text) returns boolean
language sql stable as $$
    select exists (select from cp_document where client_guid = clientguid and organization_code = orgnizationcode);
$$;

-- refuses while the portal holds documents, else removes every record under the code.
create function spcp_clientportaldelete(clientguid uuid, organizationcode text, publishcode int) returns void
language plpgsql as $$
begin
    if exists (select from cp_document where client_guid = clientguid and organization_code = organizationcode) then
        raise exception 'The client portal holds documents. Delete them before deleting the client portal.'
            using errcode = '99999';
    end if;
    delete from cp_user where organization_code = organizationcode;
    delete from cp_user_group where organization_code = organizationcode;
    delete from cp_security_group where organization_code = organizationcode;
    delete from cp_quick_search where organization_code = organizationcode;
    delete from cp_search_config where organization_code = organizationcode;
    delete from cp_system_config where organization_code = organizationcode;
    delete from cp_file_apps where organization_code = organizationcode;
    delete from cp_client where organization_code = organizationcode;
    delete from cp_company where organization_code = organizationcode;
    delete from cp_publish_client where client_guid = clientguid and publish_code = publishcode;
end;
$$;

create function spcp_fileappsinsert(xmlinput text) returns void
language sql as $$
    insert into cp_file_apps (organization_code, account_id, file_extension, application_name)
    select x.organization_code, x.account_id, x.file_extension, x.application_name
    from xmltable('/ArrayOfFileAppsEntity/FileAppsEntity' passing (xmlinput::xml) columns
             organization_code text path 'OrganizationCode', account_id int path 'AccountID',
             file_extension text path 'FileExtension', application_name text path 'ApplicationName') x;
$$;

create function spcp_systemconfiginsert(xmlinput text) returns void
language sql as $$
    insert into cp_system_config (organization_code, configuration_name, configuration_value)
    select x.organization_code, x.configuration_name, x.configuration_value
    from xmltable('/ArrayOfSystemConfigEntity/SystemConfigEntity' passing (xmlinput::xml) columns
             organization_code text path 'OrganizationCode', configuration_name text path 'ConfigurationName',
             configuration_value text path 'ConfigurationValue') x;
$$;

create function spcp_searchconfiginsert(xmlinput text) returns void
language sql as $$
    insert into cp_search_config (organization_code, search_name, search_fields)
    values ((xpath('/CP_SearchConfigEntity/OrganizationCode/text()', xmlinput::xml))[1]::text,
            (xpath('/CP_SearchConfigEntity/SearchName/text()', xmlinput::xml))[1]::text,
            (xpath('/CP_SearchConfigEntity/SearchFields/text()', xmlinput::xml))[1]::text);
$$;

-- Sets the portal's quick search fields, adding its row the first time.
create function spcp_quicksearchupdate(xmlinput text) returns void
language sql as $$
    insert into cp_quick_search (organization_code, search_fields)
    values ((xpath('/CP_QuickSearchEntity/OrganizationCode/text()', xmlinput::xml))[1]::text,
            (xpath('/CP_QuickSearchEntity/SearchFields/text()', xmlinput::xml))[1]::text)
    on conflict (organization_code) do update set search_fields = excluded.search_fields;
$$;

-- The default groups of a portal, for the account of the client it publishes.
create function spcp_defaultsecuritygroupinsert(organizationcode text) returns void
language sql as $$
    insert into cp_security_group (organization_code, group_code, account_id)
    select organizationcode, g, c.account_id
    from cp_publish_client p join client c on c.client_guid = p.client_guid,
         unnest(array['Administrators', 'Users']) g
    where p.publish_code::text = organizationcode;
$$;

create function spcp_securitygroupget(organizationcode text) returns text
language sql stable as $$
    select xmlelement(name "ArrayOfAccessGroupEntity", xmlagg(
               xmlelement(name "AccessGroupEntity",
                   xmlforest(account_id as "AccountId", group_code as "GroupCode", organization_code as "OrganizationCode"))
               order by group_code))::text
    from cp_security_group where organization_code = organizationcode;
$$;

-- The user and the group memberships marked Add.
create function spcp_userinsert(xmlinput text) returns void
language sql as $$
    insert into cp_user (user_id, first_name, password, organization_code)
    values ((xpath('/UserEntity/UserID/text()', xmlinput::xml))[1]::text,
            (xpath('/UserEntity/FirstName/text()', xmlinput::xml))[1]::text,
            (xpath('/UserEntity/Password/text()', xmlinput::xml))[1]::text,
            (xpath('/UserEntity/DocUserData/DefaultOrganization/text()', xmlinput::xml))[1]::text);
    insert into cp_user_group (user_id, organization_code, group_code, account_id)
    select (xpath('/UserEntity/UserID/text()', xmlinput::xml))[1]::text, x.organization_code, x.group_code, x.account_id
    from xmltable('/UserEntity/UserGroupData/UserGroupEntity' passing (xmlinput::xml) columns
             organization_code text path 'OrganizationCode', group_code text path 'GroupCode',
             account_id int path 'AccountId', row_state text path 'RowState') x
    where x.row_state = 'Add';
$$;

create function spdoc_allotteddiskspaceget(accountid int) returns double precision
language sql stable as $$
    select coalesce((select disk_space from account_disk_space where account_id = accountid), 0);
$$;

create function spdoc_emailconfiguredexists(organizationcode text, eventtype text) returns boolean
language sql stable as $$
    select exists (select from email_configuration where organization_code = organizationcode and event_type = eventtype);
$$;

create function spdoc_emailconfigurationget(organizationcode text, eventtype text) returns text
language sql stable as $$
    select coalesce((
        select xmlelement(name "EmailConfigEntity",
                   xmlforest(subject as "Subject", body as "Body", recipients as "Recipients"))::text
        from email_configuration where organization_code = organizationcode and event_type = eventtype),
        '<EmailConfigEntity />');
$$;
