/*
 * Seeds the tag repository of SAPGUITagService with fixed tag definitions for several programs, so
 * the tagging path can be exercised without backend data. AddTestData wraps each group of rows in
 * a SAPGUITagServiceEntry and stores it through AddTags under the group's program name. GetTags
 * looks in that repository before asking the connection, so a seeded program is answered from
 * these rows. Its per-screen filtering still happens in SAPGUITagServiceEntry.Tags. Calling
 * AddTestData again simply replaces the same entries, and DeleteCacheForTag removes one of them
 * again.
 */
using System.Collections.Generic;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.core.implementation.tag
{
    /// <summary>
    /// Holds only static data and one method, so nothing here needs an instance or keeps state
    /// beyond the repository it writes to.
    /// </summary>
    public static class SAPGUITag_TestData
    {
        /// <summary>
        /// Adding testing tagging data for some programs in order to test this feature
        /// even if the Taggingservice is not ready and/or not yet active on the backend.
        /// </summary>
        public static void AddTestData()
        {
            // Each inner array becomes one repository entry. All tags of one program must sit in
            // the same group, because a second group with the same program name would replace the
            // first.
            foreach (SapGuiTagData[] demoTagsForOneProgram in _demoTaggingData)
            {
                // A fresh entry has no tag list of its own. Tags returns an empty list when _Tags
                // is null, so an entry stored without the next line would serve no tags at all.
                SAPGUITagServiceEntry programTags = new SAPGUITagServiceEntry();
                programTags._Tags = new List<SapGuiTagData>();
                // The list is new, but the SapGuiTagData objects are shared with the static array.
                // A change made to a served tag therefore also changes the seed data for later
                // calls.
                programTags._Tags.AddRange(demoTagsForOneProgram);
                // The key is taken from the first element's ProgramName, so a group must not be
                // empty (index 0 would throw) and all its rows should share that name. AddTags
                // replaces any existing entry for the key, including the null marker GetTags
                // stores when the backend returned nothing. After this call, that program is
                // served from the seeded rows.
                SAPGUITagService.AddTags(demoTagsForOneProgram[0].ProgramName, programTags);
            }
        }

        /// <summary>
        /// Used both as the ProgramName of every row in the entry-screen group and inside the id
        /// path prefix below.
        /// </summary>
        private const string BIBSProgram = "SAPLEXAMPLE_ENTRY_SCREEN";
        /// <summary>
        /// Shared GUI id path prefix. Each tag appends ":&lt;screen&gt;/&lt;control&gt;", so
        /// BIBSSub+":1200/chkCB1.Text" ends in
        /// "…subSA_200_2:SAPLEXAMPLE_ENTRY_SCREEN:1200/chkCB1.Text".
        /// </summary>
        private const string BIBSSub = "lid:wnd[0]/usr/subSA_0100_1:SAPLEXAMPLE_ENTRY_SCREEN:0200/subSA_200_2:SAPLEXAMPLE_ENTRY_SCREEN";
        /// <summary>
        /// Entries are keyed by the ProgramName field, not by the label comments, so the first
        /// group is stored under STRANSDEMO_FLIGHTS and the grid group under BCALV_GRID_EDIT.
        /// Screen numbers are written without leading zeros ("100", "1000", "4001"). This is the
        /// same form that ParseScreenNo gives for backend data and that GetTags passes by
        /// converting its int screen number. Pairs such as AIRPORT__S and AIRPORT__T share one
        /// script id and differ only in lifetime, STATIC against TEMPORARY. Rows with a seventh
        /// argument, "LOGSYS", fill the data element.
        /// </summary>
        private static readonly SapGuiTagData[][] _demoTaggingData = new[]{
             // SAPDEMOFLIGHT
            new []{
                new SapGuiTagData("STRANSDEMO_FLIGHTS", "1000", "CARRID_LID.Text",
                        "lid:/wnd[0]/usr/ctxtAIRLINE.Text", false, SapGuiTagData.LifetimeT.TEMPORARY),
                new SapGuiTagData("STRANSDEMO_FLIGHTS", "1000", "CARRID_LID",
                        "lid:/wnd[0]/usr/ctxtAIRLINE", false, SapGuiTagData.LifetimeT.TEMPORARY),
                new SapGuiTagData("STRANSDEMO_FLIGHTS", "1000", "CARRID_SID.Text",
                        "sid:ctxtAIRLINE.Text", false, SapGuiTagData.LifetimeT.TEMPORARY),
                new SapGuiTagData("STRANSDEMO_FLIGHTS", "1000", "CARRID_SID",
                    "sid:ctxtAIRLINE", false, SapGuiTagData.LifetimeT.TEMPORARY)
            },

            // SAPLEXAMPLE_ENTRY_SCREEN
            new []{
                new SapGuiTagData(BIBSProgram, "100", "checkbox.Text",
                    BIBSSub+":1200/chkCB1.Text", false, SapGuiTagData.LifetimeT.TEMPORARY),
                new SapGuiTagData(BIBSProgram, "100", "checkbox.IsOnScreen",
                    BIBSSub+":1200/chkCB1.IsOnScreen", false, SapGuiTagData.LifetimeT.TEMPORARY),

                new SapGuiTagData(BIBSProgram, "100", "Tabstrip",
                    BIBSSub+":2400/tabsT_TABSTRIP/tabpT_TABSTRIP_FC1", false, SapGuiTagData.LifetimeT.TEMPORARY),
                new SapGuiTagData(BIBSProgram, "100", "Textfield on tab",
                    BIBSSub+":2400/tabsT_TABSTRIP/tabpT_TABSTRIP_FC1/ssubT_TABSTRIP_SCA:SAPLEXAMPLE_ENTRY_SCREEN:2410/txtT015", false, SapGuiTagData.LifetimeT.TEMPORARY),


                new SapGuiTagData(BIBSProgram, "100", "Tablectrl title",
                    BIBSSub+":2100/tblSAPLEXAMPLE_ENTRY_SCREENTC535", false, SapGuiTagData.LifetimeT.TEMPORARY),
                new SapGuiTagData(BIBSProgram, "100", "Tablectrl cell",
                    BIBSSub+":2100/tblSAPLEXAMPLE_ENTRY_SCREENTC535/txtLOOP510-F4[3,0]", false, SapGuiTagData.LifetimeT.TEMPORARY),

               new SapGuiTagData(BIBSProgram, "100", "4711__ALPHA", "value:4711",
                                    false, SapGuiTagData.LifetimeT.TEMPORARY, "LOGSYS"),
               new SapGuiTagData(BIBSProgram, "100", "06227__EXT2INT", "value:06227",
                                   false, SapGuiTagData.LifetimeT.TEMPORARY, "LOGSYS")
            },
            // BCALV_GRID_DEMO
            new []{
                new SapGuiTagData("BCALV_GRID_EDIT", "100", "Type",
                        "lid:/wnd[0]/usr/cntlBCALV_GRID_DEMO_0100_CONT1/shellcont/shell.Type", false, SapGuiTagData.LifetimeT.TEMPORARY),
                new SapGuiTagData("BCALV_GRID_EDIT", "100", "SelectedCells",
                    "lid:/wnd[0]/usr/cntlBCALV_GRID_DEMO_0100_CONT1/shellcont/shell.SelectedCells", false, SapGuiTagData.LifetimeT.TEMPORARY),
                new SapGuiTagData("BCALV_GRID_EDIT", "100", "SelRowsData",
                    "lid:/wnd[0]/usr/cntlBCALV_GRID_DEMO_0100_CONT1/shellcont/shell.SelectedRowsData", false, SapGuiTagData.LifetimeT.TEMPORARY),
                new SapGuiTagData("BCALV_GRID_EDIT", "100", "SEATSOCC_SelRowsData",
                        "lid:/wnd[0]/usr/cntlBCALV_GRID_DEMO_0100_CONT1/shellcont/shell.SelectedRowsData[SEATSOCC]", false, SapGuiTagData.LifetimeT.TEMPORARY),
                new SapGuiTagData("BCALV_GRID_EDIT", "100", "MULTIPLE_SelRowsData",
                        "lid:/wnd[0]/usr/cntlBCALV_GRID_DEMO_0100_CONT1/shellcont/shell.SelectedRowsData[CARRID,SEATSOCC]", false, SapGuiTagData.LifetimeT.TEMPORARY),

                new SapGuiTagData("BCALV_GRID_EDIT", "100", "SelectedColumnsData",
                    "lid:/wnd[0]/usr/cntlBCALV_GRID_DEMO_0100_CONT1/shellcont/shell.SelectedColumnsData", false, SapGuiTagData.LifetimeT.TEMPORARY),
                new SapGuiTagData("BCALV_GRID_EDIT", "100", "AIRPORT__S", "lid:/wnd[0]/usr/txtBLUBBER2.Text",
                        false, SapGuiTagData.LifetimeT.STATIC),
                new SapGuiTagData("BCALV_GRID_EDIT", "100", "AIRPORT__T", "lid:/wnd[0]/usr/txtBLUBBER2.Text",
                        false, SapGuiTagData.LifetimeT.TEMPORARY),
                new SapGuiTagData("BCALV_GRID_EDIT", "100", "GRID_ONSCREEN__S",
                    "lid:/wnd[0]/usr/cntlBCALV_GRID_DEMO_0100_CONT1/shellcont/shell.IsOnScreen", false, SapGuiTagData.LifetimeT.STATIC),
                new SapGuiTagData("BCALV_GRID_EDIT", "100", "GRID_ONSCREEN__T",
                    "lid:/wnd[0]/usr/cntlBCALV_GRID_DEMO_0100_CONT1/shellcont/shell.IsOnScreen", false, SapGuiTagData.LifetimeT.TEMPORARY),
                new SapGuiTagData("BCALV_GRID_EDIT", "100", "SEATSOCC_SelRowsData__EXT2INT",
                        "lid:/wnd[0]/usr/cntlBCALV_GRID_DEMO_0100_CONT1/shellcont/shell.SelectedRowsData[SEATSOCC]", false, SapGuiTagData.LifetimeT.TEMPORARY, "LOGSYS")
            },

            // BCALV_TREE_DEMO
            new []{
                new SapGuiTagData("BCALV_TREE_DEMO", "100", "Type",
                        "lid:/wnd[0]/usr/cntlTREE1/shellcont/shell/shellcont[1]/shell[1].Type", false, SapGuiTagData.LifetimeT.TEMPORARY),
                new SapGuiTagData("BCALV_TREE_DEMO", "100", "ALV SelectedNode",
                    "lid:/wnd[0]/usr/cntlTREE1/shellcont/shell/shellcont[1]/shell[1].SelectedNode", false, SapGuiTagData.LifetimeT.TEMPORARY)
            },


           // VER06360
            new []{
                new SapGuiTagData("VER06360", "100", "Tablectrl title",
                        "lid:wnd[0]/usr/tblVER06360TC", false, SapGuiTagData.LifetimeT.TEMPORARY),
                new SapGuiTagData("VER06360", "100", "SelRowsData",
                        "lid:wnd[0]/usr/tblVER06360TC.SelectedRowsData", false, SapGuiTagData.LifetimeT.TEMPORARY),
                new SapGuiTagData("VER06360", "100", "SelRowsData_col0",
                        "lid:wnd[0]/usr/tblVER06360TC.SelectedRowsData[0]", false, SapGuiTagData.LifetimeT.TEMPORARY),
                new SapGuiTagData("VER06360", "100", "SelectedColumnsData",
                    "lid:wnd[0]/usr/tblVER06360TC.SelectedColumnsData", false, SapGuiTagData.LifetimeT.TEMPORARY)
            },

            // VA01
            new []{
                new SapGuiTagData("SAPMV45A", "4001", "SoldTo",
                        "lid:/wnd[0]/usr/subSUBSCREEN_HEADER:SAPMV45A:4021/subPART-SUB:SAPMV45A:4701/ctxtKUAGV-KUNNR", false, SapGuiTagData.LifetimeT.TEMPORARY),
                new SapGuiTagData("SAPMV45A", "4001", "ShipTo",
                    "lid:/wnd[0]/usr/subSUBSCREEN_HEADER:SAPMV45A:4021/subPART-SUB:SAPMV45A:4701/ctxtKUWEV-KUNNR", false, SapGuiTagData.LifetimeT.TEMPORARY),
                new SapGuiTagData("SAPMV45A", "4001", "PoNumber", "lid:/wnd[0]/usr/subSUBSCREEN_HEADER:SAPMV45A:4021/txtVBKD-BSTKD", false, SapGuiTagData.LifetimeT.TEMPORARY),
                new SapGuiTagData("SAPMV45A", "4001", "Material1",
                    "lid:/wnd[0]/usr/tabsTAXI_TABSTRIP_OVERVIEW/tabpT\\01/ssubSUBSCREEN_BODY:SAPMV45A:4400/subSUBSCREEN_TC:SAPMV45A:4900/tblSAPMV45ATCTRL_U_ERF_AUFTRAG/ctxtRV45A-MABNR[1,0]",
                    false, SapGuiTagData.LifetimeT.TEMPORARY),
                new SapGuiTagData("SAPMV45A", "4001", "Material2",
                    "lid:/wnd[0]/usr/tabsTAXI_TABSTRIP_OVERVIEW/tabpT\\02/ssubSUBSCREEN_BODY:SAPMV45A:4401/subSUBSCREEN_TC:SAPMV45A:4900/tblSAPMV45ATCTRL_U_ERF_AUFTRAG/ctxtRV45A-MABNR[1,0]",
                    false, SapGuiTagData.LifetimeT.TEMPORARY),
            },
        };
    }
}
