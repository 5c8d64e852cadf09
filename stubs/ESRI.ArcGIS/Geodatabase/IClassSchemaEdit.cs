// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IClassSchemaEdit.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IClassSchemaEdit
    {
        void AlterAliasName(string name);
        void AlterFieldAliasName(string fieldName, string aliasName);
    }
}
