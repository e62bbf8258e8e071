using dramevel.nw.nwbc.core.implementation.Taskbar.api;

namespace dramevel.nw.nwbc.core.implementation.Taskbar
{
    public partial class NwbcTaskbar
    {
        private ITaskbarList4 _taskbarList;

        /// <summary>The shell's taskbar list, made on first use (the taskbar tab items register their windows there).</summary>
        internal ITaskbarList4 TaskbarList
        {
            get
            {
                if (_taskbarList == null)
                {
                    _taskbarList = (ITaskbarList4)new CTaskbarList();
                    _taskbarList.HrInit();
                }
                return _taskbarList;
            }
        }
    }
}
