-- Client groups of an account and their member clients; the procedures of ClientGroupDALC.
-- Input XML is read with xmltable, which unescapes text (xpath() returns text nodes escaped).
-- XmlSerializer names a ClientGroupList "ArrayOfClientGroupEntity" (the lists carry no XmlRoot).

create table client_group (
    client_group_guid uuid primary key,
    name              varchar(100) not null,
    account_id        int not null,
    organization_code varchar(15),
    office_id         int not null default 0
);

create table client_group_member (
    client_group_guid uuid not null references client_group on delete cascade,
    client_guid       uuid not null references client on delete cascade,
    primary key (client_group_guid, client_guid)
);

-- The child elements of a group's ClientGroupEntity, without its members.
create function client_group_fields(g client_group) returns xml language sql stable as $$
    select xmlforest(g.client_group_guid as "ClientGroupGUID", g.name as "Name", g.account_id as "AccountID",
                     g.organization_code as "OrganizationCode", g.office_id as "OfficeID");
$$;

-- The new group's GUID as text.
create function spdoc_clientgroupinsert(xmlinput text) returns text language plpgsql as $$
declare
    new_guid uuid := gen_random_uuid();
begin
    insert into client_group (client_group_guid, name, account_id, organization_code, office_id)
    select new_guid, x.name, x.account_id, x.organization_code, x.office_id
    from xmltable('/ClientGroupEntity' passing (xmlinput::xml) columns
        name text path 'Name', account_id int path 'AccountID',
        organization_code text path 'OrganizationCode', office_id int path 'OfficeID') x;
    return new_guid::text;
end $$;

-- Renames the group when a name is given and adds the members marked Insert.
create function spdoc_clientgroupupdate(xmlinput text) returns void language plpgsql as $$
declare
    group_guid uuid;
    group_name text;
begin
    select x.guid, x.name into group_guid, group_name
    from xmltable('/ClientGroupEntity' passing (xmlinput::xml) columns
        guid uuid path 'ClientGroupGUID', name text path 'Name') x;
    update client_group set name = coalesce(group_name, name) where client_group_guid = group_guid;
    insert into client_group_member (client_group_guid, client_guid)
    select group_guid, m.client_guid
    from xmltable('/ClientGroupEntity/GroupMemberList/ClientGroupMemberEntity' passing (xmlinput::xml) columns
        client_guid uuid path 'ClientGUID', row_state text path 'RowState') m
    where m.row_state = 'Insert';
end $$;

create function spdoc_clientgroupdelete(clientgroupguid uuid) returns void language sql as $$
    delete from client_group where client_group_guid = clientgroupguid;
$$;

create function spdoc_clientgrouplistget(organizationcode text, officeid int) returns text language sql stable as $$
    select xmlelement(name "ArrayOfClientGroupEntity", xmlagg(xmlelement(name "ClientGroupEntity", client_group_fields(g)) order by g.name))::text
    from client_group g where g.organization_code = organizationcode and g.office_id = officeid;
$$;

create function spdoc_clientgrouplistbyaccountidget(accountid int) returns text language sql stable as $$
    select xmlelement(name "ArrayOfClientGroupEntity", xmlagg(xmlelement(name "ClientGroupEntity", client_group_fields(g)) order by g.name))::text
    from client_group g where g.account_id = accountid;
$$;

-- searchtype is the SearchTypes member name: BeginsWith, else contains. Case-insensitive, as
-- SQL Server's default collation compares.
create function spdoc_clientgrouplistgetbyname(accountid int, groupname text, searchtype text) returns text language sql stable as $$
    select xmlelement(name "ArrayOfClientGroupEntity", xmlagg(xmlelement(name "ClientGroupEntity", client_group_fields(g)) order by g.name))::text
    from client_group g
    where g.account_id = accountid
      and g.name ilike case when searchtype = 'BeginsWith' then groupname || '%' else '%' || groupname || '%' end;
$$;

-- The group with its members; stored members come back as Modified, so saving the entity again
-- adds only the entries a caller marks Insert.
create function spdoc_clientgroupget(clientgroupguid uuid, accountid int) returns text language sql stable as $$
    select xmlelement(name "ClientGroupEntity", client_group_fields(g),
        xmlelement(name "GroupMemberList",
            (select xmlagg(xmlelement(name "ClientGroupMemberEntity", xmlforest(
                        m.client_guid as "ClientGUID", m.client_group_guid as "ClientGroupGUID",
                        'Modified' as "RowState")) order by m.client_guid)
             from client_group_member m where m.client_group_guid = g.client_group_guid)))::text
    from client_group g where g.client_group_guid = clientgroupguid and g.account_id = accountid;
$$;

-- True when another group of the account (not groupguid) has the name.
create function spdoc_clientgroupnameexists(groupname text, groupguid uuid, accountid int, out "exists" boolean) language sql stable as $$
    select exists (select from client_group g
                   where g.account_id = accountid and lower(g.name) = lower(groupname)
                     and g.client_group_guid <> groupguid);
$$;
