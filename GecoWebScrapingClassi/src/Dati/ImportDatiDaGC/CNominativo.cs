/*
 * Describes a person or company from the import pack: tax code and VAT number, title, names or
 * company name, a main and a postal address, two emails, a PEC address, three phones and a fax.
 * All text fields default to empty strings, so none is null unless a caller sets it so.
 */
namespace GecoWebScraping.Classi.Dati.ImportDatiDaGC
{
    /// <summary>A person or company of the import pack (nominativi.csv).</summary>
    public class CNominativo
    {
        public string Id { get; set; } = "";
        public string CodiceFiscale { get; set; } = "";
        public string PartitaIva { get; set; } = "";
        public string Titolo { get; set; } = "";
        public string Cognome { get; set; } = "";
        public string Nome { get; set; } = "";
        public string RagioneSociale { get; set; } = "";
        public string Indirizzo { get; set; } = "";
        public string NumeroCivico { get; set; } = "";
        public string Cap { get; set; } = "";
        public string Citta { get; set; } = "";
        public string Provincia { get; set; } = "";
        public string CodiceNazione { get; set; } = "";
        /// <summary>
        /// These Postale fields form a second address, independent of the main one above.
        /// </summary>
        public string IndirizzoPostale { get; set; } = "";
        public string NumeroCivicoPostale { get; set; } = "";
        public string CapPostale { get; set; } = "";
        public string CittaPostale { get; set; } = "";
        public string ProvinciaPostale { get; set; } = "";
        public string CodiceNazionePostale { get; set; } = "";
        public string Email1 { get; set; } = "";
        public string Email2 { get; set; } = "";
        public string Pec { get; set; } = "";
        public string Tel1 { get; set; } = "";
        public string Tel2 { get; set; } = "";
        public string Tel3 { get; set; } = "";
        public string Fax { get; set; } = "";
        /// <summary>
        /// False unless a caller sets it; nothing here changes it.
        /// </summary>
        public bool CompletatoDaSorgentiEsterne { get; set; }
    }
}
