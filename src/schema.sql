-- The tables that dopu.exe uses. Plain SQL that SQL Server takes too.
create table mu_setup (
    health_vault_id varchar(50) null,
    health_vault_email varchar(4000) null,
    domain varchar(255) null,
    logo_path varchar(255) null,
    privacy_statement varchar(4000) null,
    terms_of_use varchar(4000) null
);

create table patient_communication (
    patient_id varchar(50) not null,
    communication_id varchar(50) not null,
    communication_type varchar(10) not null,
    create_dt datetime not null,
    success char(1) not null
);

create table patient_vdt_activity (
    patient_id varchar(50) not null,
    from_dt datetime not null,
    to_dt datetime not null,
    create_dt datetime not null
);
