// Part of the stand-in for the tax agency's portal: what the portal knows (users, their subjects,
// invoices, cadastre) and what it has received (delegation requests). Predefiniti() is the small
// data set the stand-in ships with.
using System;
using System.Collections.Generic;

namespace PortaleAdE
{
    public class CDatiPortale
    {
        public List<CUtentePortale> Utenti { get; } = new List<CUtentePortale>();
        public List<CFatturaPortale> Fatture { get; } = new List<CFatturaPortale>();
        public List<CIntestatarioCatasto> Catasto { get; } = new List<CIntestatarioCatasto>();
        public List<CDelegaPortale> Deleghe { get; } = new List<CDelegaPortale>();
        public List<CVersamentoF24> Versamenti { get; } = new List<CVersamentoF24>();
        /// <summary>Telematic address (SDI recipient code) registered per tax code.</summary>
        public Dictionary<string, string> IndirizziTelematici { get; } = new Dictionary<string, string>();

        public static CDatiPortale Predefiniti()
        {
            var dati = new CDatiPortale();
            var amministratore = new CUtentePortale
            {
                UserName = "AMMINISTRATORE1",
                Password = "Password.2025",
                Pin = "1234567890",
                CodiceFiscale = "RSSMRA80A01H501U",
                Nome = "MARIO ROSSI",
            };
            amministratore.Incarichi.Add(new CSoggettoPortale { CodiceFiscale = "80012345676", Denominazione = "CONDOMINIO VIA ROMA 1", Adesione = "Hai aderito in data 01/02/2024 al servizio di consultazione e acquisizione delle fatture elettroniche" });
            amministratore.Incarichi.Add(new CSoggettoPortale { CodiceFiscale = "91234567898", Denominazione = "CONDOMINIO PIAZZA GARIBALDI 5", Adesione = "La richiesta di adesione è in corso di elaborazione. Lo stato sarà aggiornato entro 24 ore" });
            amministratore.Incarichi.Add(new CSoggettoPortale { CodiceFiscale = "01234567897", Denominazione = "IMPRESA PULIZIE SRL" });
            dati.Utenti.Add(amministratore);

            dati.Fatture.Add(new CFatturaPortale
            {
                Id = "10000000000001", IdSdi = "9876543210", CodiceDestinatario = "M5UXCR1", Numero = "12/A", Data = new DateTime(2025, 2, 10),
                PartitaIvaCedente = "09876543217", DenominazioneCedente = "ASCENSORI ALFA SRL",
                CodiceFiscaleCessionario = "80012345676", DenominazioneCessionario = "CONDOMINIO VIA ROMA 1", Imponibile = 1000m,
            });
            dati.Fatture.Add(new CFatturaPortale
            {
                Id = "10000000000002", IdSdi = "9876543211", CodiceDestinatario = "0000000", Numero = "345", Data = new DateTime(2025, 3, 5),
                PartitaIvaCedente = "01234567897", DenominazioneCedente = "IMPRESA PULIZIE SRL",
                CodiceFiscaleCessionario = "80012345676", DenominazioneCessionario = "CONDOMINIO VIA ROMA 1", Imponibile = 250.50m, Aliquota = 10m,
            });
            dati.Fatture.Add(new CFatturaPortale
            {
                Id = "10000000000003", IdSdi = "9876543212", Numero = "7", Data = new DateTime(2025, 2, 20),
                PartitaIvaCedente = "09876543217", DenominazioneCedente = "ASCENSORI ALFA SRL",
                CodiceFiscaleCessionario = "91234567898", DenominazioneCessionario = "CONDOMINIO PIAZZA GARIBALDI 5", Imponibile = 80m,
            });

            dati.Catasto.Add(new CIntestatarioCatasto { CodiceCatastaleComune = "H501", Foglio = "12", Particella = "345", Sub = "1", CodiceFiscale = "BNCLGU75C12F205Q", Cognome = "BIANCHI", Nome = "LUIGI" });
            dati.Catasto.Add(new CIntestatarioCatasto { CodiceCatastaleComune = "H501", Foglio = "12", Particella = "345", Sub = "2", CodiceFiscale = "VRDGPP60M10L219B", Cognome = "VERDI", Nome = "GIUSEPPE" });
            dati.IndirizziTelematici["91234567898"] = "ABC1234";

            dati.Versamenti.Add(new CVersamentoF24 { CodiceFiscale = "80012345676", Data = new DateTime(2025, 2, 17), CodiceTributo = "1040", AnnoRiferimento = "2025", MeseRiferimento = "0001", ImportoDebito = 200m });
            dati.Versamenti.Add(new CVersamentoF24 { CodiceFiscale = "80012345676", Data = new DateTime(2025, 3, 17), CodiceTributo = "1040", AnnoRiferimento = "2025", MeseRiferimento = "0002", ImportoDebito = 120.50m });
            dati.Versamenti.Add(new CVersamentoF24 { CodiceFiscale = "80012345676", Data = new DateTime(2025, 3, 17), CodiceTributo = "6099", AnnoRiferimento = "2024", ImportoCredito = 80m });
            dati.Versamenti.Add(new CVersamentoF24 { CodiceFiscale = "80012345676", Data = new DateTime(2024, 12, 16), CodiceTributo = "1040", AnnoRiferimento = "2024", MeseRiferimento = "0011", ImportoDebito = 99m });
            return dati;
        }
    }
}
