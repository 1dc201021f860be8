/*
 * One unit holding from the import pack: where the unit sits in the building, its cadastral
 * coordinates and classification, the holder with role and tax data, and the amounts and shares.
 * GetChiave joins unit id, role and tax code, so different holders of the same unit get different
 * keys while a repeated row gets the same key.
 */
namespace GecoWebScraping.Classi.Dati.ImportDatiDaGC
{
    /// <summary>A property unit of the import pack (ui.csv): cadastral coordinates, holder and share.</summary>
    public class CUnitaImmobiliare
    {
        public string Id { get; set; } = "";
        public string id_condominio { get; set; } = "";
        public string cod_edificio { get; set; } = "";
        public string nome_edificio { get; set; } = "";
        public string cod_scala { get; set; } = "";
        public string nome_scala { get; set; } = "";
        public string interno { get; set; } = "";
        public string piano { get; set; } = "";
        public string tipo_ui { get; set; } = "";
        public string tipo_cat { get; set; } = "";
        public string tipo_abit { get; set; } = "";
        public string sezione { get; set; } = "";
        public string foglio { get; set; } = "";
        public string particella { get; set; } = "";
        public string est_particella { get; set; } = "";
        public string sub { get; set; } = "";
        public string categoria { get; set; } = "";
        public string classe { get; set; } = "";
        public string consistenza { get; set; } = "";
        public string rendita { get; set; } = "";
        public string partita_catastale { get; set; } = "";
        public string ruolo { get; set; } = "";
        public string id_nominativo { get; set; } = "";
        public string codice_fiscale { get; set; } = "";
        public string cognome { get; set; } = "";
        public string nome { get; set; } = "";
        public string ragione_sociale { get; set; } = "";
        public string partita_iva { get; set; } = "";
        /// <summary>
        /// The two decimals are parsed before being stored and are 0 when unset; the percent_ and
        /// mill_ values that follow stay as text.
        /// </summary>
        public decimal importo_spesa { get; set; }
        public decimal percentuale_proprieta { get; set; }
        public string percent_reg { get; set; } = "";
        public string percent_det { get; set; } = "";
        public string percent_bil { get; set; } = "";
        public string mill_pr { get; set; } = "";
        /// <summary>
        /// False by default; nothing in this class sets it from codice_fiscale.
        /// </summary>
        public bool CodiceFiscalePresente { get; set; }

        /// <summary>Key of the holding: unit id, role and holder.</summary>
        public string GetChiave()
        {
            // Example: Id "12", ruolo "P" and codice_fiscale "ABC" give "12|P|ABC"; an empty tax
            // code leaves a trailing bar, "12|P|".
            return Id + "|" + ruolo + "|" + codice_fiscale;
        }
    }
}
