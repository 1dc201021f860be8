/*
 * Output file formats, each with a fixed numeric value.
 */
namespace GecoWebScraping.Classi
{
    public enum FormatoFile
    {
        XLS = 0,
        CSV = 1,
        PDF = 2,
    }
}
