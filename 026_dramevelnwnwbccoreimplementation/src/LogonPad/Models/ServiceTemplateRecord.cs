/*
 * Holds one entry for the add-system list. It is either an empty record filled through its
 * settable properties or one copied from a landscape service template, and Contains matches it
 * against search text.
 */
using System;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.core.implementation.LogonPad.ViewModels;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.translation.api;

namespace dramevel.nw.nwbc.core.implementation.LogonPad.Models;

/// <summary>
/// Entry for a landscape service template.
/// </summary>
internal class ServiceTemplateRecord : ViewModel, IServiceRecord
{
    private AddSystemViewModel _addSystemViewModel;

    // === PROPERTIES ===

    public string Url { get; set; }

    public string Client { get; set; }

    public string GUID { get; set; }

    public string Name { get; set; }

    public string Description { get; set; }

    public bool IsTemplate { get; set; }

    public string ToolTip { get; set; }

    /// <summary>
    /// Case-insensitive substring search over the name and, when present, the description joined by
    /// one space. For Name "Prod" and Description "ERP" the searched text is "prod erp", so "d e"
    /// also matches across the join.
    /// </summary>
    public bool Contains(string text)
    {
        string wholeText = Name;

        if (Description != null)
            wholeText += " " + Description;

        return wholeText.ToLowerInvariant().Contains(text.ToLowerInvariant());
    }

    /// <summary>
    /// The record has no commands, so activating and deactivating them does nothing.
    /// </summary>
    internal override void ActivateCommands()
    {
        //Empty
    }

    internal override void DeactivateCommands()
    {
        //Empty
    }

    // === CONSTRUCTION ===

    public ServiceTemplateRecord(AddSystemViewModel addSystemViewModel)
    {
        _addSystemViewModel = addSystemViewModel;
    }

    /// <summary>
    /// Template constructor: Url is the template's template-URL property converted to text, Client
    /// stays unset, and IsTemplate marks the entry as a template.
    /// </summary>
    public ServiceTemplateRecord(LandscapeService template, AddSystemViewModel addSystemViewModel)
    {
        GUID = template.GUID;
        Name = template.Name;
        Url = template.GetPropertyValue(CfgEnums.LandscapeService_TemplateUrl).ToString();
        Description = template.Description;
        _addSystemViewModel = addSystemViewModel;
        IsTemplate = true;
        ToolTip = Translation.Get(NwbcTextID.SH_SERVICE_TEMPLATE_TOOLTIP);
    }
}
