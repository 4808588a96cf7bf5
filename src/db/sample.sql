-- SytaVan sample master data for company 'PROVA' (run after schema.sql on an empty schema).

insert into tabditt (codditt, dt_descr, dt_moduli, dt_modulisup, dt_moduliext)
values ('PROVA', 'Ditta di prova', 0, 0, 0);

insert into tabvalu (codditt, tb_codvalu, tb_desvalu, tb_ndec) values
    ('PROVA', 0, 'Euro', 2),
    ('PROVA', 1, 'Dollaro', 2);

insert into anagra (codditt, an_conto, an_descr1, an_descr2, an_tipo, an_blocco, an_codling, an_codpag, an_listino, an_fido) values
    ('PROVA', 1001, 'Rossi Mario Spa', '', 'C', 'N', 0, 1, 0, 0),
    ('PROVA', 1002, 'Bianchi Srl', '', 'C', 'N', 0, 0, 0, 0),
    ('PROVA', 2001, 'Fornitori Riuniti Srl', '', 'F', 'N', 0, 0, 0, 0),
    ('PROVA', 1999, 'Sottoconto clienti', '', 'S', 'N', 0, 0, 0, 0);

insert into tabtpbf (codditt, tb_codtpbf, tb_destpbf, tb_tmagimp, tb_tcaumag, tb_tcauscap) values
    ('PROVA', 1, 'Ordine cliente', 1, 0, 0),
    ('PROVA', 2, 'Ordine produzione', 0, 0, 0);

insert into tabmaga (codditt, tb_codmaga, tb_desmaga, tb_codstab, tb_flclavo, tb_conto) values
    ('PROVA', 1, 'Magazzino sede', 1, ' ', 0),
    ('PROVA', 2, 'Magazzino terzista', 0, 'T', 0);

insert into tabcove (codditt, tb_codcove, tb_descove, tb_concove, tb_concova, tb_concova2, tb_concovag) values
    ('PROVA', 1, 'Vendite', 0, 0, 0, 0),
    ('PROVA', 2, 'Acquisti', 0, 0, 0, 0);

insert into tabpaga (codditt, tb_codpaga, tb_despaga, tb_tippaga, tb_nrate, tb_ggprima, tb_ggtrarate) values
    ('PROVA', 1, 'Rimessa diretta', 1, 1, 0, 0),
    ('PROVA', 2, 'Contanti', 4, 1, 0, 0);

insert into artico (codditt, ar_codart, ar_descr, ar_unmis, ar_unmis2, ar_conver, ar_tipo, ar_prezzo, ar_costo) values
    ('PROVA', 'ART1', 'Articolo uno', 'PZ', 'CF', 10, ' ', 10, 6),
    ('PROVA', 'ART2', 'Articolo due', 'KG', '', 0, ' ', 5, 3);

insert into pecx (codditt, tb_cauqtapro) values ('PROVA', 0);

insert into anaditac (codditt, ac_codditt, ac_flrifboi) values ('PROVA', 'PROVA', 'N');
