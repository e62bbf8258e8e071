using System;
using System.Collections.Generic;
using System.Linq;
using System.Security;
using System.Text;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation.datacontext.core;
using dramevel.nw.nwbc.sapgui_com.api;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.core.implementation.tag
{
    public static partial class SAPGUITagService
    {
        /// <summary>
        /// A GUI session shows another screen: the tags of its fields are read, their values taken from the session
        /// (<paramref name="extract"/>), a value whose tag names a data element is converted to its internal form, and
        /// all go under their tag ids into the application data of the canvas's data context, whose subscribers (the
        /// side panel, the page) are told.
        /// </summary>
        public static void PublishScreenFields(string programName, int screenNumber, Connection connection,
            Func<List<SapGuiTagData>, SapguiEnvironment.ExtractedFieldDataList> extract, DataContextInternal dataContext)
        {
            var fields = new SapGuiTagData.ScreenFields();
            GetTags(programName, screenNumber, connection, fields);
            if (fields.Count == 0 || dataContext == null)
            {
                return;
            }

            var toConvert = new StringBuilder();
            foreach (SapguiEnvironment.ExtractedFieldData field in extract(fields))
            {
                dataContext.Write(dataContext.NamespaceAppData, field.TagId, field.Value);
                string dataElement = fields.First(f => f.TagId == field.TagId).DataElement;
                if (dataElement.IsSet())
                {
                    toConvert.Append("<item><FIELD_NAME>").Append(SecurityElement.Escape(field.TagId)).Append("</FIELD_NAME><DATA_ELEMENT>")
                        .Append(SecurityElement.Escape(dataElement)).Append("</DATA_ELEMENT><FIELD_VALUE>")
                        .Append(SecurityElement.Escape(field.Value ?? "")).Append("</FIELD_VALUE></item>\n");
                }
            }

            if (toConvert.Length > 0)
            {
                string query = "program=" + Uri.EscapeDataString(programName) + "&screen=" + screenNumber;
                foreach (ConvertedFieldData converted in ConvertFields(query, toConvert.ToString(), connection) ?? new List<ConvertedFieldData>())
                {
                    dataContext.Write(dataContext.NamespaceAppData, converted.TagId, converted.InternalValue);
                }
            }

            dataContext.PublishChanges();
        }
    }
}
