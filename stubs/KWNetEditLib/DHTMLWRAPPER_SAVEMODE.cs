// Stand-in for the KWNetEdit HTML editor type library (KWNetEditLib): the save modes its control takes.
namespace KWNetEditLib
{
    public enum DHTMLWRAPPER_SAVEMODE
    {
        DHTMLWRAPPER_SAVEMODE_SAVE = 1,
        DHTMLWRAPPER_SAVEMODE_NOSAVE = 2,
        DHTMLWRAPPER_SAVEMODE_PROMPT = 3
    }
}
