/*
 * Reads an electronic invoice XML into a flat set of strings: LeggiDatiFatturaDaFileXML loads the
 * file, finds the general-data, seller and buyer sections through Primo, and fills the fields,
 * using Denominazione and IdFiscale for each party. A missing field element yields an empty
 * string, and the call returns an outcome alongside the data, which is null on failure.
 */
using System;
using System.Linq;
using System.Xml.Linq;

namespace GecoWebScraping.Classi.Dati
{
    /// <summary>Main data of an electronic invoice (FatturaPA XML).</summary>
    public class CDatiFatturaADE
    {
        public string numero { get; set; } = "";
        public string data { get; set; } = "";
        public string tipoDocumento { get; set; } = "";
        public string importoTotale { get; set; } = "";
        public string idFiscaleCedentePrestatore { get; set; } = "";
        public string denominazioneCedentePrestatore { get; set; } = "";
        public string idFiscaleCessionarioCommittente { get; set; } = "";
        public string denominazioneCessionarioCommittente { get; set; } = "";

        /// <summary>
        /// Follows the path one name at a time, each step taking the first element in document
        /// order among all descendants at any depth whose local name matches, so XML namespaces are
        /// ignored; a failed step makes the result null.
        /// </summary>
        private static XElement Primo(XContainer pNodo, params string[] pPercorso)
        {
            XContainer corrente = pNodo;
            foreach (string nome in pPercorso)
            {
                corrente = corrente?.Descendants().FirstOrDefault(e => e.Name.LocalName == nome);
            }
            return corrente as XElement;
        }

        private static string Denominazione(XElement pSoggetto)
        {
            string denominazione = Primo(pSoggetto, "Anagrafica", "Denominazione")?.Value;
            if (!string.IsNullOrEmpty(denominazione)) return denominazione.Trim();
            // Without a Denominazione, joins Nome and Cognome; with only Nome "X" the result is
            // "X", and with neither it is empty.
            return ((Primo(pSoggetto, "Anagrafica", "Nome")?.Value ?? "") + " " + (Primo(pSoggetto, "Anagrafica", "Cognome")?.Value ?? "")).Trim();
        }

        private static string IdFiscale(XElement pSoggetto)
        {
            XElement id = Primo(pSoggetto, "IdFiscaleIVA");
            // Country and code are concatenated, e.g. IdPaese "IT" and IdCodice "123" give
            // "IT123"; CodiceFiscale is read only when no IdFiscaleIVA exists.
            if (id != null) return (Primo(id, "IdPaese")?.Value ?? "") + (Primo(id, "IdCodice")?.Value ?? "");
            return Primo(pSoggetto, "CodiceFiscale")?.Value ?? "";
        }

        public static (CEsitoOperazione, CDatiFatturaADE) LeggiDatiFatturaDaFileXML(string pPercorso)
        {
            try
            {
                XDocument doc = XDocument.Load(pPercorso);
                XElement cedente = Primo(doc, "CedentePrestatore");
                XElement cessionario = Primo(doc, "CessionarioCommittente");
                XElement datiDocumento = Primo(doc, "DatiGeneraliDocumento");
                // A file without this section is reported as an error rather than parsed into
                // empty fields.
                if (datiDocumento == null)
                    return (new CEsitoOperazione(EsitoOperazioneEnum.errore, TipoErroreEnum.nonDefinito, "Il file non è una fattura elettronica: " + pPercorso), null);
                var fattura = new CDatiFatturaADE
                {
                    numero = Primo(datiDocumento, "Numero")?.Value ?? "",
                    data = Primo(datiDocumento, "Data")?.Value ?? "",
                    tipoDocumento = Primo(datiDocumento, "TipoDocumento")?.Value ?? "",
                    importoTotale = Primo(datiDocumento, "ImportoTotaleDocumento")?.Value ?? "",
                    idFiscaleCedentePrestatore = cedente == null ? "" : IdFiscale(cedente),
                    denominazioneCedentePrestatore = cedente == null ? "" : Denominazione(cedente),
                    idFiscaleCessionarioCommittente = cessionario == null ? "" : IdFiscale(cessionario),
                    denominazioneCessionarioCommittente = cessionario == null ? "" : Denominazione(cessionario),
                };
                return (new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, ""), fattura);
            }
            catch (Exception ex)
            {
                // Load failures such as a missing file or malformed XML end here as an
                // erroreImprevisto outcome.
                return (new CEsitoOperazione().AssegnaEsitoDaEccezione(ex, "LeggiDatiFatturaDaFileXML " + pPercorso), null);
            }
        }
    }
}
