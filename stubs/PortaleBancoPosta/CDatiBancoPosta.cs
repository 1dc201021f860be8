// Part of the stand-in for BancoPosta Impresa Online: users, companies, accounts and movements;
// Predefiniti() is the small data set the stand-in ships with.
using System;
using System.Collections.Generic;

namespace PortaleBancoPosta
{
    public class CDatiBancoPosta
    {
        public List<CUtenteBancoPosta> Utenti { get; } = new List<CUtenteBancoPosta>();
        public List<CMovimentoBancoPosta> Movimenti { get; } = new List<CMovimentoBancoPosta>();

        public const string IbanViaRoma = "IT66X0760103200000012345678";

        public static CDatiBancoPosta Predefiniti()
        {
            var dati = new CDatiBancoPosta();
            var utente = new CUtenteBancoPosta { UserName = "studio.rossi", Password = "Poste.2025" };
            var azienda = new CAziendaBancoPosta { CodiceAzienda = "A0012345", Denominazione = "CONDOMINIO VIA ROMA 1" };
            azienda.Iban.Add(IbanViaRoma);
            utente.Aziende.Add(azienda);
            dati.Utenti.Add(utente);
            dati.Movimenti.Add(new CMovimentoBancoPosta { Iban = IbanViaRoma, Data = new DateTime(2025, 1, 10), DataValuta = new DateTime(2025, 1, 10), Descrizione = "BOLLETTINO QUOTA CONDOMINIALE INT. 1", Importo = 350m, Bollettino = "000012345678" });
            dati.Movimenti.Add(new CMovimentoBancoPosta { Iban = IbanViaRoma, Data = new DateTime(2025, 1, 20), DataValuta = new DateTime(2025, 1, 21), Descrizione = "BONIFICO ASCENSORI ALFA SRL FT 12/A", Importo = -1220m });
            dati.Movimenti.Add(new CMovimentoBancoPosta { Iban = IbanViaRoma, Data = new DateTime(2025, 2, 3), DataValuta = new DateTime(2025, 2, 3), Descrizione = "BOLLETTINO QUOTA CONDOMINIALE INT. 2", Importo = 410m, Bollettino = "000012345679" });
            return dati;
        }
    }
}
