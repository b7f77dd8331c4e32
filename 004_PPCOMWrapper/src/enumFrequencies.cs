/*
 * Frequencies as int values; one member, SWV_CLK_24MHz, valued 24.
 */
namespace PP_COM_Wrapper
{
    public enum enumFrequencies : int
    {
        SWV_CLK_24MHz = 24,
    }
}
