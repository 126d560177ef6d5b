-- Clients related to a client, with the relationship; the procedures of RelatedClientDALC.
-- Input is RelatedClientList XML, read with xmltable (it unescapes text, xpath() does not).
-- XmlSerializer names a RelatedClientList "ArrayOfRelatedClientEntity" (the list carries no XmlRoot).

create table related_client (
    client_guid         uuid not null references client on delete cascade,
    related_client_guid uuid not null references client on delete cascade,
    relationship        varchar(50),
    user_id             varchar(64),
    primary key (client_guid, related_client_guid)
);

create function related_client_rows(xmlinput text)
returns table (client_guid uuid, related_client_guid uuid, relationship text) language sql stable as $$
    select * from xmltable('/ArrayOfRelatedClientEntity/RelatedClientEntity' passing (xmlinput::xml) columns
        client_guid uuid path 'ClientGUID', related_client_guid uuid path 'RelatedClientGUID',
        relationship text path 'Relationship');
$$;

create function spdoc_relatedclientinsert(xmlinput text, userid text) returns void language sql as $$
    insert into related_client (client_guid, related_client_guid, relationship, user_id)
    select r.client_guid, r.related_client_guid, r.relationship, userid from related_client_rows(xmlinput) r;
$$;

-- Sets the relationship of each pair in the list.
create function spdoc_relatedclientupdate(xmlinput text, userid text) returns void language sql as $$
    update related_client c set relationship = r.relationship, user_id = userid
    from related_client_rows(xmlinput) r
    where c.client_guid = r.client_guid and c.related_client_guid = r.related_client_guid;
$$;

-- Removes every client related to the client.
create function spdoc_relatedclientdelete(clientguid uuid) returns void language sql as $$
    delete from related_client where client_guid = clientguid;
$$;

create function spdoc_relatedclientgetlist(clientguid text) returns text language sql stable as $$
    select xmlelement(name "ArrayOfRelatedClientEntity", xmlagg(xmlelement(name "RelatedClientEntity", xmlforest(
        r.client_guid as "ClientGUID", r.related_client_guid as "RelatedClientGUID",
        r.relationship as "Relationship")) order by r.related_client_guid))::text
    from related_client r where r.client_guid = clientguid::uuid;
$$;
