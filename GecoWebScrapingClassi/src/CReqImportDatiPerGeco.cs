using GecoWebScraping.Classi.Dati.ImportDatiDaGC;
using System.Collections.Generic;

namespace GecoWebScraping.Classi
{
    /// <summary>
    /// Request object for one import run. Collections default to empty lists, so callers may append
    /// to Condomini and Dettagli without null checks; AnagraficheUlteriori alone defaults to null,
    /// meaning no extra owners. TipoFile starts as NonDefinito until chosen manually, and
    /// land-registry checks are on by default.
    /// </summary>
    public class CReqImportDatiPerGeco
    {
        //percorso file da cui leggere i dati
        public string PercorsoFileDaImportare { get; set; } = "";

        //tipo file (selezionato manualmente)
        public OrigineDatiImportDatiGecoEnum TipoFile { get; set; } = OrigineDatiImportDatiGecoEnum.NonDefinito;

        //percorso file se c'è necessita di link ai comuni
        public string PercorsoFileComuni { get; set; } = "";

        //effettua le verifiche catasto AdE
        public bool EffettuaVerificheCatastoAdE { get; set; } = true;

        //crea nominative senza cf
        public bool CreaAnagraficheSenzaCF { get; set; } = false;

        //proprietari da aggiungere ovunque venga fuori la ditta/condominio
        public List < CNominativo > AnagraficheUlteriori { get; set; } = null;

        //dati in formato generico oggetto soluzione
        public List<CCondominio> Condomini { get; set; } = new List<CCondominio>();

        //dati in formato generico
        public List<CRigaDettaglioExcelMrDoc> Dettagli { get; set; } = new List<CRigaDettaglioExcelMrDoc>();

    }
}
