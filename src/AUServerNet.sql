-- The application database of AUServerNet, in PostgreSQL's dialect: its tables, and for each stored
-- procedure that the service calls a function of that name taking the parameters that it passes.
-- Text compares case-insensitively, as on SQL Server's default collation.
create collation ci (provider = icu, locale = 'und-u-ks-level2', deterministic = false);

create table system_config (cfg_code text collate ci primary key, cfg_value text);
-- Minutes between upload passes.
insert into system_config values ('INTERVAL_UPLOAD', '5');

create table last_number_counter (doc_type text collate ci, seq_group text collate ci, create_date text);

create table client_interface (client text collate ci primary key, interface_on boolean not null default true);

-- Per client: FTP_IMPORT (import folder), FILENAME_PATTERN, ORDER_UPLOAD (procedure for its files).
create table client_parameter_tbl (client text collate ci, customer text collate ci, reference text collate ci,
    param_code text collate ci, param_value text);

create table interface_manual_workspace (id serial primary key, client text collate ci, upload_type text,
    file_name text collate ci, data_string text, maker text collate ci);

create table interface_manual_workspace_msg (userid text collate ci, file_name text collate ci,
    sqlstatus text collate ci, msg text);

create table msg_center (userid text, msg text, ref text, maker text, msg_time timestamp default now());

create function client_interface_get() returns table (client text) language sql as $$
    select c.client from client_interface c where c.interface_on order by c.client $$;

create function client_parameter_tbl_get(client text, customer text, reference text, param_code text)
    returns table (param_value text) language sql as $$
    select p.param_value from client_parameter_tbl p
    where p.client = $1 and p.customer = $2 and p.reference = $3 and p.param_code = $4 $$;

create function interface_manual_workspace_update(client text, upload_type text, file_name text,
    data_string text, maker text) returns void language sql as $$
    insert into interface_manual_workspace (client, upload_type, file_name, data_string, maker)
    values ($1, $2, $3, $4, $5) $$;

create function interface_manual_workspace_delete(client text, maker text) returns void language sql as $$
    delete from interface_manual_workspace w where w.client = $1 and w.maker = $2 $$;

-- Checks the maker's lines of one file and writes its message: ERROR when a line has another count
-- of comma-separated fields than the first line, else OK.
create function order_upload(file_name text, maker text, rtn_msg text) returns void language sql as $$
    with l as (select w.id, length(w.data_string) - length(replace(w.data_string, ',', '')) + 1 as fields
               from interface_manual_workspace w where w.file_name = $1 and w.maker = $2),
         c as (select count(*) as lines,
                      count(*) filter (where l.fields <> (select fields from l order by id limit 1)) as bad
               from l)
    insert into interface_manual_workspace_msg (userid, file_name, sqlstatus, msg)
    select $2, $1, case when c.bad = 0 then 'OK' else 'ERROR' end,
           case when c.bad = 0 then c.lines || ' lines loaded'
                else c.bad || ' of ' || c.lines || ' lines have another count of fields than the first' end
    from c $$;

create function bi_upload_option(client text, upload_option text, maker text) returns void language plpgsql as $$
begin
    perform order_upload(f.file_name, $3, '')
    from (select distinct w.file_name from interface_manual_workspace w where w.client = $1 and w.maker = $3) f;
end $$;

create function interface_manual_workspace_msg_get(userid text) returns table (sqlstatus text, file_name text)
    language sql as $$
    select m.sqlstatus, m.file_name from interface_manual_workspace_msg m where m.userid = $1 $$;

create function interface_manual_workspace_msg_delete(userid text) returns void language sql as $$
    delete from interface_manual_workspace_msg m where m.userid = $1 $$;

-- -1 sends the file to ERROR, 0 to UPLOADED.
create function auto_upload_movefile_determinant(userid text, file_name text) returns table (return_value int)
    language sql as $$
    select case when exists (select 1 from interface_manual_workspace_msg m
                             where m.userid = $1 and m.file_name = $2 and m.sqlstatus = 'ERROR')
                then -1 else 0 end $$;

create function msg_center_update(userid text, msg text, ref text, maker text) returns void language sql as $$
    insert into msg_center (userid, msg, ref, maker) values ($1, $2, $3, $4) $$;
