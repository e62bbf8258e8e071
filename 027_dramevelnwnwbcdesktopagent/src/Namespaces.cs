// Imported by the agent's pipe server, holding none of its types.
namespace dramevel.nw.nwbc.desktopagent.shell
{
}
