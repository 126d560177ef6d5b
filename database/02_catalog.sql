-- Where index server catalogs are created: one row for client-portal catalogs, one for document catalogs.
create table catalog_setting (
    client_portal  boolean primary key,
    webservice_url varchar(250) not null,
    server         varchar(64) not null,
    location       varchar(250) not null,
    user_id        varchar(64),
    password       varchar(64)
);

create function spdoc_catalogcreationinfoget(clientportal boolean) returns text
language sql stable as $$
    select coalesce((
        select xmlelement(name "CatalogEntity",
                   xmlforest(webservice_url as "WebserviceURL", server as "Server", location as "Location",
                             user_id as "UserID", password as "Password"))::text
        from catalog_setting where client_portal = clientportal),
        '<CatalogEntity />');
$$;
