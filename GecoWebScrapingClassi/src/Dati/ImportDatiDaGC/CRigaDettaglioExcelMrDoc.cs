/*
 * One row of a cadastral detail sheet: unit coordinates, holder's tax code, title and names,
 * classification, income, partita, ownership share and address. Text fields default to empty
 * strings.
 */
namespace GecoWebScraping.Classi.Dati.ImportDatiDaGC
{
    /// <summary>A row of the cadastral detail sheet of the other program (MrDoc).</summary>
    public class CRigaDettaglioExcelMrDoc
    {
        public string Foglio { get; set; } = "";
        public string Particella { get; set; } = "";
        public string Sub { get; set; } = "";
        public string CodiceFiscale { get; set; } = "";
        public string Titolarita { get; set; } = "";
        public string Cognome { get; set; } = "";
        public string Nome { get; set; } = "";
        public string NominativoODenominazione { get; set; } = "";
        public string Categoria { get; set; } = "";
        public string Classe { get; set; } = "";
        public string Consistenza { get; set; } = "";
        public string Rendita { get; set; } = "";
        public string Partita { get; set; } = "";
        /// <summary>
        /// The only numeric field: the share is parsed before it is stored here and is 0 when never
        /// set.
        /// </summary>
        public decimal PercentualeProprieta { get; set; }
        public string Indirizzo { get; set; } = "";
        public string Civico { get; set; } = "";
        public string Piano { get; set; } = "";
    }
}
