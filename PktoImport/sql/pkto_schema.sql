-- Die Tabellen, die der Import liest und schreibt, in ihrer schlichtesten Form.
-- Zeiten sind Wanduhr-Sekunden ab dem 1.1.1970 (siehe Zeit.vb), Stichtage Text yyyy-MM-dd.
-- owner_tp_key (die eigene Firma) traegt ein, wer die Datenbank einrichtet.

CREATE TABLE tauschpartner (
    key     bigint PRIMARY KEY,
    kurzbez text,
    bez1    text
);

CREATE TABLE ladungstraeger (
    key     bigint PRIMARY KEY,
    kurzbez text,
    bez1    text
);

CREATE TABLE bewegungen_kopf (
    key     bigserial PRIMARY KEY,
    tp1_key bigint,
    tp2_key bigint,
    zeit    numeric,
    belegnr text
);

-- Die gruenen (bestaetigten) Saetze; bewegungen.valid_key zeigt darauf.
CREATE TABLE validated (
    key         bigserial PRIMARY KEY,
    create_user text,
    create_time numeric,
    bemerkung   text
);

CREATE TABLE bewegungen (
    key                 bigserial PRIMARY KEY,
    bewegungen_kopf_key bigint NOT NULL REFERENCES bewegungen_kopf (key),
    lt_key              bigint NOT NULL,
    tp1_lt              integer,
    tp1_lt_multi        integer,
    tp2_lt              integer,
    tp2_lt_multi        integer,
    valid_key           bigint
);

-- Die Zettel (Wiedervorlage) an einem Kopf.
CREATE TABLE wiedervorlage (
    key               bigserial PRIMARY KEY,
    bewegung_kopf_key numeric,
    wvtext            text,
    faellig_zeit      numeric,
    benutzer          text,
    geaendert_um_zeit numeric
);

CREATE SCHEMA pkto_ext;

CREATE TABLE pkto_ext.config (
    key   text PRIMARY KEY,
    value text
);

CREATE TABLE pkto_ext.saldo_bestaetigung (
    key                            bigserial PRIMARY KEY,
    command_id                     text,
    cloud_confirmation_id          text NOT NULL,
    snapshot_id                    text,
    periode                        text,
    stichtag                       text,
    tp_key                         bigint NOT NULL,
    lt_key                         bigint NOT NULL,
    bewegung_key                   bigint NOT NULL DEFAULT 0,
    decision                       text NOT NULL,
    korrektur_menge                numeric,
    kommentar                      text,
    bestaetigt_von                 text,
    bestaetigt_um_zeit             numeric,
    saldo_richtung                 integer,
    source_counter_bewegungen      bigint,
    source_counter_bewegungen_kopf bigint,
    soll_tp1_lt                    integer,
    soll_tp1_lt_multi              integer,
    soll_tp2_lt                    integer,
    soll_tp2_lt_multi              integer,
    soll_zeit                      numeric,
    soll_kopf_key                  bigint,
    soll_tp1_key                   bigint,
    soll_tp2_key                   bigint,
    soll_saldo                     numeric,
    status                         text NOT NULL DEFAULT 'pending',
    uebertrag_bis                  text,
    import_valid_key               bigint,
    importiert_um_zeit             numeric,
    importiert_von                 text
);

CREATE TABLE pkto_ext.hinweis (
    key                bigserial PRIMARY KEY,
    command_id         text,
    cloud_hinweis_id   text,
    art                text,
    tp_key             bigint NOT NULL,
    lt_key             bigint NOT NULL DEFAULT 0,
    snapshot_id        text,
    periode            text,
    stichtag           text,
    betrifft_email     text,
    text               text,
    detail             text,
    erkannt_um_zeit    numeric,
    status             text NOT NULL DEFAULT 'pending',
    importiert_um_zeit numeric,
    importiert_von     text
);

-- Positiv: der erste Name eines Saldos schuldet dem zweiten.
CREATE VIEW pkto_ext.v_systeminfo AS SELECT 1 AS saldo_richtung;

-- Der Saldo jedes Paares je Ladungstraeger aus den Buchungen, deren Kopf vor dem Ende des
-- Tages liegt. Die eigene Seite einer Buchung ist der Eingang der Firma, die andere ihr
-- Ausgang; positiv heisst: tp_key hat mehr bekommen als gegeben, schuldet also gegen_tp_key.
CREATE FUNCTION pkto_ext.f_monatssaldo(tag date)
RETURNS TABLE (tp_key bigint, gegen_tp_key bigint, lt_key bigint, saldo numeric)
LANGUAGE sql STABLE AS $$
    SELECT s.firma, s.gegen, s.lt, sum(s.menge)
      FROM (SELECT k.tp1_key, k.tp2_key, b.lt_key, COALESCE(b.tp1_lt, 0) - COALESCE(b.tp2_lt, 0)
              FROM bewegungen b JOIN bewegungen_kopf k ON k.key = b.bewegungen_kopf_key
             WHERE k.zeit < extract(epoch FROM CAST(tag + 1 AS timestamp))
            UNION ALL
            SELECT k.tp2_key, k.tp1_key, b.lt_key, COALESCE(b.tp2_lt, 0) - COALESCE(b.tp1_lt, 0)
              FROM bewegungen b JOIN bewegungen_kopf k ON k.key = b.bewegungen_kopf_key
             WHERE k.zeit < extract(epoch FROM CAST(tag + 1 AS timestamp))) AS s(firma, gegen, lt, menge)
     GROUP BY s.firma, s.gegen, s.lt
$$;

INSERT INTO pkto_ext.config (key, value) VALUES ('schema_version', '1.4');
