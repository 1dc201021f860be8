-- f_nominativi_ui: the names of the people of a unit (unita' immobiliare) in an exercise,
-- in the order of their shares (QuotePersona), separated by ", ".
CREATE OR REPLACE FUNCTION f_nominativi_ui(p_id_ui integer, p_id_esercizio integer)
  RETURNS text AS
$BODY$
  SELECT string_agg(a.ragione_sociale, ', ' ORDER BY q.posizione, q.id)
    FROM quotepersona q
    JOIN anagrafica a ON a.id = q.id_anagrafica
   WHERE q.id_ui = p_id_ui
     AND q.id_esercizio = p_id_esercizio;
$BODY$
  LANGUAGE sql STABLE;
ALTER FUNCTION f_nominativi_ui(integer, integer) OWNER TO postgres;
