/*
 * Declares managed wrappers for three creatable COM classes: a database, a dependent variable and
 * a parameter. None of their members has a managed body; each extern InternalCall method is
 * forwarded by the runtime to the COM object behind the class's interfaces. Creating one with new
 * activates the COM class named by its Guid, and a failed call reaches the caller as an exception.
 * Properties appear as get_/set_ method pairs sharing one DispId, strings travel as BSTRs and
 * object returns as VARIANTs. Database, region, unit and collection objects pass between the
 * classes as COM interfaces, so a parameter can hold a database and both other classes a region.
 */
namespace libStreamstatsDB
{
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    /// <summary>
    /// The Guid is the class identity that new uses to activate the COM object, and FCanCreate
    /// marks the class as creatable. With ClassInterfaceType.None there is no class interface, so
    /// members are reached through _nssDatabase or nssDatabase.
    /// </summary>
    [ComImportAttribute()]
    [GuidAttribute("53486257-1807-4E84-8DD6-856A1F5E4396")]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FCanCreate)]
    public class nssDatabaseClass : _nssDatabase, nssDatabase
    {
        /// <summary>
        /// AreaUnits and FlowUnits are plain methods rather than properties, so they have no
        /// SpecialName and no setter. Each call goes back to the COM object and returns an
        /// interface wrapped as nssUnits.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(1610809357)]
        public virtual extern nssUnits AreaUnits();
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(1610809358)]
        public virtual extern nssUnits FlowUnits();
        /// <summary>
        /// Units returns the collection type from the FColl library, marshaled as an interface like
        /// the other FastCollection members of this class.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(1610809360)]
        public virtual extern global::FColl.FastCollection Units();
        /// <summary>
        /// The get_ and set_ pairs share one DispId, so late-bound callers see a single SelStats
        /// property. The setter takes its value by ref with In and Out, so a variable must be
        /// passed, and whatever the COM side copies back is left in it. The pairs below follow the
        /// same shape.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [DispId(1745027079)]
        public virtual extern void set_SelStats([In, Out, MarshalAs(UnmanagedType.Interface)] ref global::FColl.FastCollection p0);
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(1745027079)]
        public virtual extern global::FColl.FastCollection get_SelStats();
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [DispId(1745027078)]
        public virtual extern void set_StationTypes([In, Out, MarshalAs(UnmanagedType.Interface)] ref global::FColl.FastCollection p0);
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(1745027078)]
        public virtual extern global::FColl.FastCollection get_StationTypes();
        /// <summary>
        /// Unlike the neighbouring collection properties, StatType holds a single ssStatType
        /// interface, and its setter also takes it by ref.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [DispId(1745027077)]
        public virtual extern void set_StatType([In, Out, MarshalAs(UnmanagedType.Interface)] ref ssStatType p0);
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(1745027077)]
        public virtual extern ssStatType get_StatType();
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [DispId(1745027076)]
        public virtual extern void set_StatisticTypes([In, Out, MarshalAs(UnmanagedType.Interface)] ref global::FColl.FastCollection p0);
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(1745027076)]
        public virtual extern global::FColl.FastCollection get_StatisticTypes();
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [DispId(1745027075)]
        public virtual extern void set_Parameters([In, Out, MarshalAs(UnmanagedType.Interface)] ref global::FColl.FastCollection p0);
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(1745027075)]
        public virtual extern global::FColl.FastCollection get_Parameters();
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [DispId(1745027074)]
        public virtual extern void set_LFStats([In, Out, MarshalAs(UnmanagedType.Interface)] ref global::FColl.FastCollection p0);
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(1745027074)]
        public virtual extern global::FColl.FastCollection get_LFStats();
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [DispId(1745027073)]
        public virtual extern void set_Returns([In, Out, MarshalAs(UnmanagedType.Interface)] ref global::FColl.FastCollection p0);
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(1745027073)]
        public virtual extern global::FColl.FastCollection get_Returns();
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [DispId(1745027072)]
        public virtual extern void set_Sources([In, Out, MarshalAs(UnmanagedType.Interface)] ref global::FColl.FastCollection p0);
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(1745027072)]
        public virtual extern global::FColl.FastCollection get_Sources();
        /// <summary>
        /// All six arguments are marshaled as BSTRs, including DateTime, which is a string here
        /// rather than System.DateTime, so the caller must format it. The int result is whatever
        /// the COM side returns.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [DispId(1610809367)]
        public virtual extern int RecordUserInfo([In, MarshalAs(UnmanagedType.BStr)] string UserName, [In, MarshalAs(UnmanagedType.BStr)] string LogOnName, [In, MarshalAs(UnmanagedType.BStr)] string Organization, [In, MarshalAs(UnmanagedType.BStr)] string DateTime, [In, MarshalAs(UnmanagedType.BStr)] string Explanation, [In, MarshalAs(UnmanagedType.BStr)] string Where);
        /// <summary>
        /// The result is a VARIANT surfaced as object, so callers must check its runtime type
        /// before using it. Id and fldID are 32-bit integers, while RecID, oldval and newval are
        /// strings.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(1610809368)]
        public virtual extern object RecordChanges([In] int Id, [In, MarshalAs(UnmanagedType.BStr)] string TableName, [In] int fldID, [In, MarshalAs(UnmanagedType.BStr)] string RecID, [In, MarshalAs(UnmanagedType.BStr)] string oldval, [In, MarshalAs(UnmanagedType.BStr)] string newval);
    }
    
    /// <summary>
    /// ComConversionLoss marks that some type information for this class could not be expressed in
    /// managed form. The class is still creatable like the others.
    /// </summary>
    [ComImportAttribute()]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [ComConversionLossAttribute()]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FCanCreate)]
    [GuidAttribute("4FDF9D60-BEBA-4E71-AC4D-8AEFE38BDABC")]
    public class nssDepVarClass : _nssDepVar, nssDepVar
    {
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(1745027077)]
        public virtual extern nssRegion get_Region();
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [DispId(1745027077)]
        public virtual extern void set_Region([In, Out, MarshalAs(UnmanagedType.Interface)] ref nssRegion p0);
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [DispId(1745027076)]
        public virtual extern void set_Units([In, Out, MarshalAs(UnmanagedType.Interface)] ref nssUnits p0);
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(1745027076)]
        public virtual extern nssUnits get_Units();
        /// <summary>
        /// XiVector is exposed both as this collection property and, in Add and Edit, as an
        /// optional XiVectorText string.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(1745027074)]
        public virtual extern global::FColl.FastCollection get_XiVector();
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [DispId(1745027074)]
        public virtual extern void set_XiVector([In, Out, MarshalAs(UnmanagedType.Interface)] ref global::FColl.FastCollection p0);
        /// <summary>
        /// IsReturn is passed by ref with In and Out, so the caller must supply a variable, and the
        /// COM side may change it. Region and Name are required, and the remaining eleven strings
        /// are optional. Numeric-looking values such as StdErr or BCF are passed as text, leaving
        /// any conversion to the COM side.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [DispId(1610809370)]
        public virtual extern int Add([In, Out] ref bool IsReturn, [In, MarshalAs(UnmanagedType.Interface)] nssRegion Region, [In, MarshalAs(UnmanagedType.BStr)] string Name, [In, Optional, MarshalAs(UnmanagedType.BStr)] string StdErr, [In, Optional, MarshalAs(UnmanagedType.BStr)] string EstErr, [In, Optional, MarshalAs(UnmanagedType.BStr)] string PreErr, [In, Optional, MarshalAs(UnmanagedType.BStr)] string eqyrs, [In, Optional, MarshalAs(UnmanagedType.BStr)] string BCF, [In, Optional, MarshalAs(UnmanagedType.BStr)] string tDist, [In, Optional, MarshalAs(UnmanagedType.BStr)] string Variance, [In, Optional, MarshalAs(UnmanagedType.BStr)] string ExpDA, [In, Optional, MarshalAs(UnmanagedType.BStr)] string Equation, [In, Optional, MarshalAs(UnmanagedType.BStr)] string XiVectorText, [In, Optional, MarshalAs(UnmanagedType.BStr)] string OrderIndex);
        /// <summary>
        /// Takes no arguments and returns nothing, so a failure reaches the caller only as an
        /// exception from the COM call.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [DispId(1610809371)]
        public virtual extern void Delete();
        /// <summary>
        /// Name is required, and twelve optional strings follow. Constant is among them, although
        /// Add has no Constant argument. There is no Region or IsReturn argument here.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [DispId(1610809372)]
        public virtual extern void Edit([In, MarshalAs(UnmanagedType.BStr)] string Name, [In, Optional, MarshalAs(UnmanagedType.BStr)] string StdErr, [In, Optional, MarshalAs(UnmanagedType.BStr)] string EstErr, [In, Optional, MarshalAs(UnmanagedType.BStr)] string PreErr, [In, Optional, MarshalAs(UnmanagedType.BStr)] string eqyrs, [In, Optional, MarshalAs(UnmanagedType.BStr)] string Constant, [In, Optional, MarshalAs(UnmanagedType.BStr)] string BCF, [In, Optional, MarshalAs(UnmanagedType.BStr)] string tDist, [In, Optional, MarshalAs(UnmanagedType.BStr)] string Variance, [In, Optional, MarshalAs(UnmanagedType.BStr)] string ExpDA, [In, Optional, MarshalAs(UnmanagedType.BStr)] string Equation, [In, Optional, MarshalAs(UnmanagedType.BStr)] string XiVectorText, [In, Optional, MarshalAs(UnmanagedType.BStr)] string OrderIndex);
        /// <summary>
        /// The matrix comes back as a VARIANT surfaced as object, so callers must check its type
        /// before indexing it.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(1610809373)]
        public virtual extern object PopulateMatrix();
        /// <summary>
        /// covArray is passed by ref with In and Out, so the array the caller holds after the call
        /// may be one the COM side wrote back. DepVarID is a plain 32-bit integer.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [DispId(1610809374)]
        public virtual extern void AddMatrix([In, MarshalAs(UnmanagedType.Interface)] nssRegion Region, [In] int DepVarID, [In, Out] ref System.Array covArray);
        /// <summary>
        /// Returns a bool from the COM side and takes no arguments.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [DispId(1610809375)]
        public virtual extern bool ClearOldMatrix();
    }
    
    /// <summary>
    /// A creatable COM class like the two above; with no class interface, its members are reached
    /// through _nssParameter or nssParameter.
    /// </summary>
    [ComImportAttribute()]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [GuidAttribute("0B088BBE-2724-4D47-B4D9-7704A7FB494E")]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FCanCreate)]
    public class nssParameterClass : _nssParameter, nssParameter
    {
        /// <summary>
        /// DB holds an nssDatabase interface, which links a parameter to a database object. As with
        /// the other setters, set_DB takes the value by ref.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(1745027087)]
        public virtual extern nssDatabase get_DB();
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [DispId(1745027087)]
        public virtual extern void set_DB([In, Out, MarshalAs(UnmanagedType.Interface)] ref nssDatabase p0);
        /// <summary>
        /// WantMetric is passed by ref with In and Out, so a variable is required, and its value
        /// may differ after the call. GetMax below has the same shape.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [DispId(1610809360)]
        public virtual extern double GetMin([In, Out] ref bool WantMetric);
        /// <summary>
        /// The new value goes by value as a double, while IsMetric goes by ref. SetMax below
        /// mirrors this.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [DispId(1610809361)]
        public virtual extern void SetMin([In] double newValue, [In, Out] ref bool IsMetric);
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [DispId(1610809362)]
        public virtual extern double GetMax([In, Out] ref bool WantMetric);
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [DispId(1610809363)]
        public virtual extern void SetMax([In] double newValue, [In, Out] ref bool IsMetric);
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(1745027077)]
        public virtual extern nssRegion get_Region();
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        [DispId(1745027077)]
        public virtual extern void set_Region([In, Out, MarshalAs(UnmanagedType.Interface)] ref nssRegion p0);
        /// <summary>
        /// Min, Max and ConvFlag are all passed as strings, and success or failure is returned as a
        /// bool.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [DispId(1610809364)]
        public virtual extern bool Add([In, MarshalAs(UnmanagedType.Interface)] nssRegion Region, [In, MarshalAs(UnmanagedType.BStr)] string StatLabel, [In, MarshalAs(UnmanagedType.BStr)] string Min, [In, MarshalAs(UnmanagedType.BStr)] string Max, [In, MarshalAs(UnmanagedType.BStr)] string ConvFlag);
        /// <summary>
        /// SimVar and RegVar are passed by value as bools, unlike the by-ref flags elsewhere in
        /// this class, so literals can be passed.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [DispId(1610809365)]
        public virtual extern bool AddROIUserParm([In, MarshalAs(UnmanagedType.Interface)] nssRegion Region, [In, MarshalAs(UnmanagedType.BStr)] string StatLabel, [In, MarshalAs(UnmanagedType.BStr)] string CorrelationType, [In] bool SimVar, [In] bool RegVar);
        /// <summary>
        /// Unlike the dependent variable's Delete, this one returns a bool.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [DispId(1610809366)]
        public virtual extern bool Delete();
        /// <summary>
        /// ConvFlag is a 16-bit short here but a string in Add, so callers must convert: a flag of
        /// 1 goes as (short)1 to Edit and as "1" to Add.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [DispId(1610809367)]
        public virtual extern void Edit([In, MarshalAs(UnmanagedType.BStr)] string StatLabel, [In, MarshalAs(UnmanagedType.BStr)] string Min, [In, MarshalAs(UnmanagedType.BStr)] string Max, [In] short ConvFlag);
    }
}
