-- Tables shared by the procedures. Each procedure is a function of the same name, lower-cased.

-- Client master records; the client data service reads and updates them too.
create table client (
    client_guid   uuid primary key,
    account_id    int not null,
    client_id     varchar(12) not null,
    name1         varchar(45) not null,
    primary_email varchar(100),
    created_by    varchar(64),
    last_updated  timestamp not null default now()
);

-- A client's document record: organization, office and folders.
create table document_client (
    client_guid            uuid primary key references client on delete cascade,
    organization_code      varchar(15) not null,
    office_id              int not null,
    document_path          varchar(250) not null,
    unmanaged_path         varchar(250),
    directory_template_key int not null default 0,
    melrilix_client_id     varchar(20) not null default '',
    disk_cost              double precision not null default 0,
    last_updated           timestamp not null default now()
);

-- Tax client IDs of a client; tax_type is P, G or B.
create table melrilix_client_id (
    client_guid        uuid not null references client on delete cascade,
    melrilix_client_id varchar(20) not null,
    tax_type           varchar(3) not null,
    is_default         boolean not null default false,
    primary key (client_guid, melrilix_client_id, tax_type)
);

-- Documents of a client; type H or S, status S, static_path is the document's folder.
create table document (
    document_guid      uuid primary key,
    client_guid        uuid not null references client on delete cascade,
    document_name      varchar(200),
    type               varchar(1) not null default 'N',
    status             varchar(1) not null default 'N',
    static_path        varchar(250),
    in_caseware_folder boolean not null default false
);
