/*
 * Declares managed views of COM interfaces and one COM class so .NET code can call a component
 * through the runtime's COM interop. None of the members has a managed body; every call is
 * forwarded to the COM object behind the reference. _Repliche and ReplicheClass expose a
 * collection with an enumerator, Elimina, EliminaTutto and Add. _Impostazioni and
 * Impostazioni___v1 declare overlapping settings methods under the same DispIds. __DataExchange is
 * a dispatch-only interface with a single Status call.
 */
namespace DraneMex {
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Because this interface is declared InterfaceIsIDispatch, calls go through IDispatch::Invoke
    /// by DispId rather than by vtable slot. Each DispId must match the component's type library,
    /// while member order does not matter.
    /// </summary>
    [ComImport]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [Guid("F7BBB157-5479-43DB-8C85-FB88636E9613")]
    [TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FHidden)]
    public interface __DataExchange {
        /// <summary>
        /// PreserveSig stops a failure returned by the call from being raised as an exception.
        /// lCancel is marshaled in and out, so a value set on either side of the call is seen by
        /// the other after it returns.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(1)]
        void Status([In] [MarshalAs(UnmanagedType.BStr)] string sDescrizione, [In] byte nPercento, [In, Out] ref bool lCancel);
    }

    /// <summary>
    /// With no InterfaceType attribute, the runtime treats this interface as dual, so its members
    /// map to vtable slots in declaration order. Reordering, inserting or removing members shifts
    /// those slots and makes calls reach the wrong method.
    /// </summary>
    [ComImport]
    [TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FHidden)]
    [Guid("578644BC-C43E-48BC-96DA-04122C283E66")]
    public interface _Repliche : System.Collections.IEnumerable {
        /// <summary>
        /// DispId -4 is the standard DISPID_NEWENUM. The custom marshaler wraps the returned
        /// IEnumVARIANT as an IEnumerator, so foreach works. The member is redeclared with new
        /// because a COM-imported interface does not take vtable slots from the interfaces it
        /// inherits.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(-4)]
        [TypeLibFunc(TypeLibFuncFlags.FHidden)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        new System.Collections.IEnumerator GetEnumerator();

        /// <summary>
        /// UnmanagedType.Struct marshals the result as a VARIANT, so the caller receives a boxed
        /// value, or null for an empty VARIANT, whose type is chosen by the component.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809350)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object Elimina([In] [MarshalAs(UnmanagedType.BStr)] string sNome);
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809351)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object EliminaTutto();
        
        /// <summary>
        /// sDescrizione is marked optional and marshaled as an in/out BSTR, so whatever string the
        /// component writes back replaces the caller's variable after the call.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809352)]
        [return: MarshalAs(UnmanagedType.Interface)]
        Replica Add([In] [MarshalAs(UnmanagedType.BStr)] string sNome, [In, Out, Optional, MarshalAs(UnmanagedType.BStr)] ref string sDescrizione);
    }

    /// <summary>
    /// These members reuse DispIds that Impostazioni___v1 also declares. As a dual interface,
    /// though, this one has its own vtable order, so each declaration must keep the order the
    /// component expects.
    /// </summary>
    [ComImport]
    [TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FHidden)]
    [Guid("EF05AF12-6CBC-453D-BADB-214A133146F1")]
    public interface _Impostazioni {
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809354)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string NewGuid();
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809355)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string RitornaMessaggioErrore([In] int nCodError);
        
        /// <summary>
        /// Without PreserveSig, a failing HRESULT from this call is thrown as an exception. The int
        /// returned is the component's separate return value, not that HRESULT.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809356)]
        int VerificaCompletaImpostazioni();
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809359)]
        int VerificaIntegritaDati();
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809362)]
        int VerificaPresenzaMedico([In, MarshalAs(UnmanagedType.BStr)] string sCodOm);
    }

    /// <summary>
    /// This interface also has no InterfaceType attribute, so it is bound as dual. The order of its
    /// methods and accessors fixes the vtable layout: each accessor takes its own slot, with the
    /// getter before the setter.
    /// </summary>
    [ComImport]
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [Guid("6513E6AE-6359-43BC-B725-4AABA20BAC4D")]
    public interface Impostazioni___v1 {
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809354)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string NewGuid();
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809355)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string RitornaMessaggioErrore([In] int nCodError);

        /// <summary>
        /// A property's accessors share its DispId and are told apart by invoke kind, with get as a
        /// property read and set as a property write.
        /// </summary>
        [DispId(1745027081)]
        Repliche Repliche {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1745027081)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }

        [DispId(1745027080)]
        string IDSyncro {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1745027080)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1745027080)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }

        /// <summary>
        /// IndexerName makes the indexer's member name GuidText instead of Item. C# callers still
        /// write obj[sGuid], and the indexer has only a getter.
        /// </summary>
        [IndexerName("GuidText")]
        [DispId(1745027079)]
        string this[[In, MarshalAs(UnmanagedType.BStr)] string sGuid] {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1745027079)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }

        [DispId(1745027078)]
        EnumModeSyncro ModeSyncro {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1745027078)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1745027078)]
            [param: In]
            set;
        }

        [DispId(1745027077)]
        string PathMelredexReg {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1745027077)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1745027077)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }

        [DispId(1745027076)]
        string PathCartelleCliniche {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1745027076)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1745027076)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }

        [DispId(1745027075)]
        string PathArchiviCliniciAlternativi {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1745027075)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1745027075)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }

        [DispId(1745027074)]
        string PathPersonalizzazioni {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1745027074)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1745027074)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        /// <summary>
        /// These three methods repeat the DispIds used on _Impostazioni, so late-bound calls
        /// through either interface name the same dispatch members.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809356)]
        int VerificaCompletaImpostazioni();
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809359)]
        int VerificaIntegritaDati();
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809362)]
        int VerificaPresenzaMedico([In] [MarshalAs(UnmanagedType.BStr)] string sCodOm);
    }

    /// <summary>
    /// As a ComImport class, its Guid is the CLSID the runtime activates when code writes new
    /// ReplicheClass(). ClassInterfaceType.None means no class interface is generated, so callers
    /// reach the object only through the interfaces it lists.
    /// </summary>
    [ComImport]
    [Guid("5B054E8A-0C52-4EA6-AB6A-A9C158578F23")]
    [ClassInterface(ClassInterfaceType.None)]
    public class ReplicheClass : _Repliche, Repliche, System.Collections.IEnumerable {
        /// <summary>
        /// These extern members have no managed bodies. The runtime routes each call to the
        /// matching member of the COM object, so their attributes must agree with those on
        /// _Repliche.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(-4)]
        [TypeLibFunc(TypeLibFuncFlags.FHidden)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        public virtual extern System.Collections.IEnumerator GetEnumerator();

        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809350)]
        [return: MarshalAs(UnmanagedType.Struct)]
        public virtual extern object Elimina([In] [MarshalAs(UnmanagedType.BStr)] string sNome);
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809351)]
        [return: MarshalAs(UnmanagedType.Struct)]
        public virtual extern object EliminaTutto();
        
        /// <summary>
        /// Add returns the new item as an interface pointer wrapped as Replica. The optional ref
        /// description is copied back after the call, as on _Repliche.Add.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809352)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern Replica Add([In] [MarshalAs(UnmanagedType.BStr)] string sNome, [In, Out, Optional, MarshalAs(UnmanagedType.BStr)] ref string sDescrizione);
    }
}
