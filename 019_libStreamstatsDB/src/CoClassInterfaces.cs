/*
 * Gives each creatable class of the type library an interface name that code can construct with
 * new, backed by its Class coclass through the CoClass attribute. The nssProject declaration is
 * the only one that also extends an event interface, so the project's events can be subscribed to
 * through a nssProject reference. No declaration adds members of its own: every call goes to the
 * underscored interface each one extends.
 */
namespace libStreamstatsDB
{
    using System.Runtime.InteropServices;

    // The coclass interfaces of the type library, missing from the declarations: each is the
    // default interface of its class under the class's own name, so `new nssProject()` creates
    // nssProjectClass. ssStatType has no declaration of its own here: it is only passed through.

    [ComImport, Guid("4BE68534-A5A5-4361-AAAB-D3F0C42B37C6"), CoClass(typeof(nssProjectClass))]
    public interface nssProject : _nssProject, __nssProject_Event { }

    /// <summary>
    /// ComImport marks this as an interface implemented by COM objects, and its Guid is the
    /// identifier requested when a COM object is cast to it; every declaration below, down to
    /// ssSource, follows the same pattern.
    /// </summary>
    [ComImport, Guid("B8DBC848-F786-4779-B02B-CB6BD10D4FF5"), CoClass(typeof(nssDatabaseClass))]
    public interface nssDatabase : _nssDatabase { }

    [ComImport, Guid("535AA890-9EA3-4D87-A2ED-3C8C0B111FF8"), CoClass(typeof(nssDepVarClass))]
    public interface nssDepVar : _nssDepVar { }

    [ComImport, Guid("A5E8E1F3-F32E-45F3-9C6E-8F68DC298E9D"), CoClass(typeof(nssParameterClass))]
    public interface nssParameter : _nssParameter { }

    [ComImport, Guid("7A953674-5B97-4C7D-A793-6F07EE92E924"), CoClass(typeof(nssROIClass))]
    public interface nssROI : _nssROI { }

    [ComImport, Guid("150A2442-C345-459A-B4F6-8118118D0699"), CoClass(typeof(nssRegionClass))]
    public interface nssRegion : _nssRegion { }

    [ComImport, Guid("7F8E85BB-977B-4D31-943D-97F48DE5E492"), CoClass(typeof(nssScenarioClass))]
    public interface nssScenario : _nssScenario { }

    [ComImport, Guid("24aa983f-e99e-41d9-ab19-5c6f4f4f94ea"), CoClass(typeof(nssStateClass))]
    public interface nssState : _nssState { }

    [ComImport, Guid("661dc88a-6b39-41cf-9b1c-15dab95a3424"), CoClass(typeof(nssUnitsClass))]
    public interface nssUnits : _nssUnits { }

    [ComImport, Guid("fcde3e01-5801-48b0-a801-fc078cb1b5bb"), CoClass(typeof(nssWeightClass))]
    public interface nssWeight : _nssWeight { }

    [ComImport, Guid("11abdf73-edc6-4824-852d-de79fa1f18ec"), CoClass(typeof(ssCountyClass))]
    public interface ssCounty : _ssCounty { }

    [ComImport, Guid("1057884d-8fe5-40e3-accf-b4e4286adbdb"), CoClass(typeof(ssHUCClass))]
    public interface ssHUC : _ssHUC { }

    [ComImport, Guid("f6ef3423-fe03-4c02-b23b-07efef73a96a"), CoClass(typeof(ssMCDClass))]
    public interface ssMCD : _ssMCD { }

    [ComImport, Guid("25c2e8e1-8fed-46df-80b8-4f0690cbd1ee"), CoClass(typeof(ssSourceClass))]
    public interface ssSource : _ssSource { }

    /// <summary>
    /// Without ComImport, a Guid or a CoClass attribute, this is a plain managed interface: it
    /// cannot be created with new, and it declares no members.
    /// </summary>
    public interface ssStatType { }
}
