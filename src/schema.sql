create table tbl_cell_report_rgp (
    id integer primary key,
    num varchar(50),
    lat float,
    long float,
    handler int,
    starcom int,
    type varchar(10),
    ip varchar(50),
    port int
);
