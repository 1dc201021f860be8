/*
 * Holds one condominium of a download request and creates its account entries, each linked back to
 * this condominium so an account alone can reach its company code and description.
 */
using System;
using System.Collections.Generic;

namespace GecoWebScraping.Classi
{
    /// <summary>A condominium (BancoPosta company code) and the documents asked for its accounts.</summary>
    public class CBPIOLRichiestaCondominio
    {
        public string CodiceAzienda { get; set; } = "";
        public string CodiceFiscale { get; set; } = "";
        public string Descrizione { get; set; } = "";
        public List<CBPIOLRichiestaContoCorrente> ContiCorrenti { get; } = new List<CBPIOLRichiestaContoCorrente>();

        public CBPIOLRichiestaContoCorrente AggiungiContoCorrente(string pIban, PosteBPIOLTipoDocumento pTipo, DateTime pDataInizio, DateTime pDataFine, string pFileOutput)
        {
            // Passing this to the constructor is what lets GetCondominio return the owning
            // condominium later.
            var conto = new CBPIOLRichiestaContoCorrente(this) { Iban = pIban, TipoFile = pTipo, DataInizio = pDataInizio, DataFine = pDataFine, FileOutput = pFileOutput };
            ContiCorrenti.Add(conto);
            return conto;
        }

        /// <summary>
        /// Same as AggiungiContoCorrente, then stores pTipoData on the new entry; through the other
        /// method TipoData stays null.
        /// </summary>
        public CBPIOLRichiestaContoCorrente AggiungiContoCorrente896(string pIban, PosteBPIOLTipoDocumento pTipo, DateTime pDataInizio, DateTime pDataFine, string pFileOutput, object pTipoData)
        {
            CBPIOLRichiestaContoCorrente conto = AggiungiContoCorrente(pIban, pTipo, pDataInizio, pDataFine, pFileOutput);
            conto.TipoData = pTipoData;
            return conto;
        }
    }
}
