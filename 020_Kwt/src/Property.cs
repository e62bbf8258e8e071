//=========================================================
// Package   : KWT
// File      : Property.cs
// Class     : internal class Property
// Created   : 11.01.2012
//
// Instances of predefined KWT Properties
// which are not visible to users (SPR)
//
// The HTML attributes 'title', 'lang' and 'xml:lang'
// are stored as KWT Properties with identical names.
//=========================================================

using System;

namespace Kwt
{
/// <summary>
/// Name/value pair with a reference description; only the value can change after construction, name
/// and info stay fixed.
/// </summary>
internal class Property
{
    private string name;    // name of property (similar to HTML attribute name)
    private string value;   // value of property (similar to HTML attribute value)
    private string info;    // description of the property's meaning (for reference)

    public Property(String pName, String pValue, String pInfo)
    {
        name = pName;
        value = pValue;
        info = pInfo;
    }

    public string GetName()
    {
        return name;
    }

    public string GetValue()
    {
        return value;
    }

    public void SetValue(string pValue)
    {
        value = pValue;
    }

    public string GetInfo()
    {
        return info;
    }

} // internal class Property

} // namespace Kwt
