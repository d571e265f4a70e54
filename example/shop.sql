drop table if exists item
GO
create table item (id integer primary key, name text, price real)
GO
insert into item values (1, 'pen', 1.5), (2, 'ink', 3), (3, 'pad', 4.25)
GO
