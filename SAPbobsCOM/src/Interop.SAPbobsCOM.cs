/*
 * Declares managed wrappers for COM coclasses in the EDF-prefixed object model, so .NET code can
 * create them with new and call into them. Every member is extern with InternalCall: the runtime
 * forwards each call to the COM object behind the wrapper, marshals strings as BSTR, and turns a
 * failing HRESULT into an exception. Most classes share one five-member XML surface: write state
 * to a file or string, return a schema, and read state back from a file or string. The two
 * collection classes instead hand out entries through Item, Add and a COM enumerator, and can
 * write XML but not load it.
 */
namespace SAPbobsCOM {
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// TypeLibType 2 marks the coclass as creatable, so new EDFEntriesCollectionClass() asks COM to
    /// create the object whose CLSID is the Guid below. ClassInterfaceType.None stops the runtime
    /// from generating a class interface, so callers reach members only through the interfaces
    /// listed. DefaultMember("Item") together with DispId(0) makes Item the default member for
    /// late-bound callers. GetEnumerator, under DispId -4, returns a native enumerator that the
    /// custom marshaler wraps as IEnumerator, which lets foreach walk the entries.
    /// </summary>
    [TypeLibType(((short)(2)))]
    [Guid("D8AC6101-8D42-4FA4-8392-05DA424C7CEC")]
    [ClassInterface(ClassInterfaceType.None)]
    [System.Reflection.DefaultMember("Item")]
    [ComImport()]
    public class EDFEntriesCollectionClass : IEDFEntriesCollection, EDFEntriesCollection, System.Collections.IEnumerable {

        /// <summary>
        /// Returns an enumerator that iterates through a collection.
        /// </summary>
        [DispId(-4)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral" +
            ", PublicKeyToken=b03f5f7f11d50a3a")]
        [TypeLibFunc(((short)(1)))]
        public virtual extern System.Collections.IEnumerator GetEnumerator();

        /// <summary>
        /// Returns the Entry at the given index
        /// </summary>
        [DispId(0)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern EDFEntry Item([In()] [MarshalAs(UnmanagedType.Struct)] object vtIndex);

        /// <summary>
        /// Creates a new instance of entry and adds it to the collection
        /// </summary>
        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern EDFEntry Add();

        /// <summary>
        /// Writes the collection to an XML file
        /// </summary>
        [DispId(3)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void ToXMLFile([In()] [MarshalAs(UnmanagedType.BStr)] string bstrFileName);

        /// <summary>
        /// Writes the collection to an XML string
        /// </summary>
        [DispId(4)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string ToXMLString();

        /// <summary>
        /// Returns the schema of the collection
        /// </summary>
        [DispId(5)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetXMLSchema();
    }

    /// <summary>
    /// Creatable wrapper exposing the shared XML members under DispIds 1 to 5. Late-bound IDispatch
    /// callers bind by these numbers, so changing one would send their calls to a different member.
    /// </summary>
    [TypeLibType(((short)(2)))]
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("D4560CFD-D4A5-47B3-BC2B-293305315AD6")]
    [ComImport()]
    public class EDFEntryAddLogInputParamsClass : IEDFEntryAddLogInputParams, EDFEntryAddLogInputParams {

        /// <summary>
        /// The runtime copies the file name into a BSTR for the duration of the call and frees it
        /// afterwards. Nothing is returned, so a failure shows up only as an exception.
        /// </summary>
        [DispId(1)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void ToXMLFile([In()] [MarshalAs(UnmanagedType.BStr)] string bstrFileName);

        /// <summary>
        /// The BSTR from the COM side is copied into a managed string and freed by the marshaler,
        /// so the caller is left holding no unmanaged memory.
        /// </summary>
        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string ToXMLString();

        /// <summary>
        /// The schema comes back as text through the same BSTR-to-string conversion as ToXMLString,
        /// and it has no parameter to vary.
        /// </summary>
        [DispId(3)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetXMLSchema();

        /// <summary>
        /// Only a file name crosses the boundary. Any change this makes lands in the COM object
        /// itself, and the managed wrapper keeps no copy of it.
        /// </summary>
        [DispId(4)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void FromXMLFile([In()] [MarshalAs(UnmanagedType.BStr)] string bstrFileName);

        /// <summary>
        /// This is the in-memory counterpart of FromXMLFile: the whole XML text is passed as one
        /// BSTR instead of a path.
        /// </summary>
        [DispId(5)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void FromXMLString([In()] [MarshalAs(UnmanagedType.BStr)] string bstrXML);
    }

    /// <summary>
    /// Wrapper for a single entry. It is also the type that EDFEntriesCollectionClass.Item and Add
    /// return through its EDFEntry interface, and those results arrive as interface pointers
    /// wrapped by the runtime.
    /// </summary>
    [TypeLibType(((short)(2)))]
    [Guid("5ADCEC3D-D2B3-4B6E-9A58-885834A2EEDB")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComImport()]
    public class EDFEntryClass : IEDFEntry, EDFEntry {

        /// <summary>
        /// Because PreserveSig is not set, the HRESULT is hidden from the managed signature:
        /// success returns normally and failure throws.
        /// </summary>
        [DispId(1)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void ToXMLFile([In()] [MarshalAs(UnmanagedType.BStr)] string bstrFileName);

        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string ToXMLString();

        [DispId(3)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetXMLSchema();

        [DispId(4)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void FromXMLFile([In()] [MarshalAs(UnmanagedType.BStr)] string bstrFileName);

        /// <summary>
        /// The XML is marshaled as an [In] BSTR only, so the caller's string is never modified.
        /// </summary>
        [DispId(5)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void FromXMLString([In()] [MarshalAs(UnmanagedType.BStr)] string bstrXML);
    }

    /// <summary>
    /// Input-parameter wrapper with the same five-member layout and DispId numbering as the other
    /// single-object classes, under its own CLSID.
    /// </summary>
    [TypeLibType(((short)(2)))]
    [Guid("DD481107-860C-4965-BD52-1DE9592A68A9")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComImport()]
    public class EDFEntryInputParamsClass : IEDFEntryInputParams, EDFEntryInputParams {

        [DispId(1)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void ToXMLFile([In()] [MarshalAs(UnmanagedType.BStr)] string bstrFileName);

        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string ToXMLString();

        [DispId(3)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetXMLSchema();

        /// <summary>
        /// Takes a path as a BSTR. How the path is resolved is decided on the COM side, not by the
        /// marshaler.
        /// </summary>
        [DispId(4)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void FromXMLFile([In()] [MarshalAs(UnmanagedType.BStr)] string bstrFileName);

        [DispId(5)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void FromXMLString([In()] [MarshalAs(UnmanagedType.BStr)] string bstrXML);
    }

    /// <summary>
    /// Creatable list-input wrapper. Its members are bound by DispIds 1 to 5 exactly as in the
    /// sibling parameter classes, so code written against one can use the same member names on the
    /// others.
    /// </summary>
    [TypeLibType(((short)(2)))]
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("E3E91C6E-984B-4E6A-ABBE-1D65BD6F1AB6")]
    [ComImport()]
    public class EDFEntryListInputParamsClass : IEDFEntryListInputParams, EDFEntryListInputParams {

        [DispId(1)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void ToXMLFile([In()] [MarshalAs(UnmanagedType.BStr)] string bstrFileName);

        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string ToXMLString();

        [DispId(3)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetXMLSchema();

        [DispId(4)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void FromXMLFile([In()] [MarshalAs(UnmanagedType.BStr)] string bstrFileName);

        /// <summary>
        /// A null managed string is marshaled as a null BSTR. What the COM object then does with it
        /// is not fixed by this declaration.
        /// </summary>
        [DispId(5)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void FromXMLString([In()] [MarshalAs(UnmanagedType.BStr)] string bstrXML);
    }

    /// <summary>
    /// Wrapper for a single log record. It is the element type handed out by
    /// EDFEntryLogsCollectionClass.Item and Add.
    /// </summary>
    [TypeLibType(((short)(2)))]
    [Guid("8B1CEE4C-934B-40C4-98EB-98334B86A76F")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComImport()]
    public class EDFEntryLogClass : IEDFEntryLog, EDFEntryLog {

        [DispId(1)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void ToXMLFile([In()] [MarshalAs(UnmanagedType.BStr)] string bstrFileName);

        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string ToXMLString();

        [DispId(3)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetXMLSchema();

        [DispId(4)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void FromXMLFile([In()] [MarshalAs(UnmanagedType.BStr)] string bstrFileName);

        /// <summary>
        /// Takes the XML text in and returns nothing, so any effect shows only on the underlying
        /// object.
        /// </summary>
        [DispId(5)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void FromXMLString([In()] [MarshalAs(UnmanagedType.BStr)] string bstrXML);
    }

    /// <summary>
    /// Log-input wrapper that follows the same XML member pattern as the other parameter classes.
    /// </summary>
    [TypeLibType(((short)(2)))]
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("A3FD6674-25EC-4AE0-A5B7-787355CF8C48")]
    [ComImport()]
    public class EDFEntryLogInputParamsClass : IEDFEntryLogInputParams, EDFEntryLogInputParams {

        [DispId(1)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void ToXMLFile([In()] [MarshalAs(UnmanagedType.BStr)] string bstrFileName);

        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string ToXMLString();

        [DispId(3)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetXMLSchema();

        [DispId(4)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void FromXMLFile([In()] [MarshalAs(UnmanagedType.BStr)] string bstrFileName);

        /// <summary>
        /// The same BSTR-in, void-out signature as every other FromXMLString here, under DispId 5.
        /// </summary>
        [DispId(5)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void FromXMLString([In()] [MarshalAs(UnmanagedType.BStr)] string bstrXML);
    }

    /// <summary>
    /// Log counterpart of EDFEntriesCollectionClass, with the same layout: Item at DispId 0 is the
    /// default member, Add creates and appends a new log entry, and DispId -4 supplies the
    /// enumerator used by foreach. Its index is passed as a VARIANT built from the managed object,
    /// and each enumerated element arrives as object, so callers cast it themselves. Like the other
    /// collection, it can write itself as XML but exposes no member to load XML.
    /// </summary>
    [TypeLibType(((short)(2)))]
    [Guid("DEBDE0F1-C5C5-4CF7-899C-13483E460A90")]
    [ClassInterface(ClassInterfaceType.None)]
    [System.Reflection.DefaultMember("Item")]
    [ComImport()]
    public class EDFEntryLogsCollectionClass : IEDFEntryLogsCollection, EDFEntryLogsCollection, System.Collections.IEnumerable {

        /// <summary>
        /// Returns an enumerator that iterates through a collection.
        /// </summary>
        [DispId(-4)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral" +
            ", PublicKeyToken=b03f5f7f11d50a3a")]
        [TypeLibFunc(((short)(1)))]
        public virtual extern System.Collections.IEnumerator GetEnumerator();

        /// <summary>
        /// Returns the entry at the given index
        /// </summary>
        [DispId(0)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern EDFEntryLog Item([In()] [MarshalAs(UnmanagedType.Struct)] object vtIndex);

        /// <summary>
        /// Creates a new instance of entry and adds it to the collection
        /// </summary>
        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern EDFEntryLog Add();

        /// <summary>
        /// Writes collection into an XML file
        /// </summary>
        [DispId(3)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void ToXMLFile([In()] [MarshalAs(UnmanagedType.BStr)] string bstrFileName);

        /// <summary>
        /// Writes collection into a string
        /// </summary>
        [DispId(4)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string ToXMLString();

        /// <summary>
        /// Returns the schema of the collection
        /// </summary>
        [DispId(5)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetXMLSchema();
    }

    /// <summary>
    /// Wrapper for an import entry that shares the five XML members. It is created by COM from the
    /// CLSID in its Guid attribute.
    /// </summary>
    [TypeLibType(((short)(2)))]
    [Guid("D8985465-C5AC-42D7-927D-9DE55E6D8FCD")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComImport()]
    public class EDFImportEntryClass : IEDFImportEntry, EDFImportEntry {

        /// <summary>
        /// The target file name goes to the COM object unchanged, apart from its conversion to
        /// BSTR.
        /// </summary>
        [DispId(1)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void ToXMLFile([In()] [MarshalAs(UnmanagedType.BStr)] string bstrFileName);

        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string ToXMLString();

        [DispId(3)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetXMLSchema();

        [DispId(4)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void FromXMLFile([In()] [MarshalAs(UnmanagedType.BStr)] string bstrFileName);

        [DispId(5)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void FromXMLString([In()] [MarshalAs(UnmanagedType.BStr)] string bstrXML);
    }

    /// <summary>
    /// Mapping wrapper with the same XML member pattern and the same DispId numbering as the
    /// others.
    /// </summary>
    [TypeLibType(((short)(2)))]
    [Guid("CFB43FD1-77B2-45B7-B1E2-A9CFEAD987A1")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComImport()]
    public class EDFMappingClass : IEDFMapping, EDFMapping {

        [DispId(1)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void ToXMLFile([In()] [MarshalAs(UnmanagedType.BStr)] string bstrFileName);

        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string ToXMLString();

        [DispId(3)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetXMLSchema();

        [DispId(4)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void FromXMLFile([In()] [MarshalAs(UnmanagedType.BStr)] string bstrFileName);

        /// <summary>
        /// Like every FromXML member here, it returns nothing, so success can be seen only through
        /// the object's later behaviour or its XML output.
        /// </summary>
        [DispId(5)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void FromXMLString([In()] [MarshalAs(UnmanagedType.BStr)] string bstrXML);
    }

    /// <summary>
    /// Mapping-input wrapper, structured like the other input-parameter classes.
    /// </summary>
    [TypeLibType(((short)(2)))]
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("448615CD-124A-46EC-BCA1-8F7DCF5EC346")]
    [ComImport()]
    public class EDFMappingInputParamsClass : IEDFMappingInputParams, EDFMappingInputParams {

        [DispId(1)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void ToXMLFile([In()] [MarshalAs(UnmanagedType.BStr)] string bstrFileName);

        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string ToXMLString();

        [DispId(3)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetXMLSchema();

        [DispId(4)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void FromXMLFile([In()] [MarshalAs(UnmanagedType.BStr)] string bstrFileName);

        /// <summary>
        /// The string is released by the marshaler once the call returns, so the COM side must not
        /// hold on to the pointer it receives.
        /// </summary>
        [DispId(5)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void FromXMLString([In()] [MarshalAs(UnmanagedType.BStr)] string bstrXML);
    }

    /// <summary>
    /// Protocol wrapper exposing the shared XML members under DispIds 1 to 5.
    /// </summary>
    [TypeLibType(((short)(2)))]
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("B4A006CF-7DD6-49B1-975A-684201D06688")]
    [ComImport()]
    public class EDFProtocolClass : IEDFProtocol, EDFProtocol {

        [DispId(1)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void ToXMLFile([In()] [MarshalAs(UnmanagedType.BStr)] string bstrFileName);

        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string ToXMLString();

        [DispId(3)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetXMLSchema();

        [DispId(4)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void FromXMLFile([In()] [MarshalAs(UnmanagedType.BStr)] string bstrFileName);

        /// <summary>
        /// Because PreserveSig is not set, a failing HRESULT from the COM object surfaces here as
        /// an exception.
        /// </summary>
        [DispId(5)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void FromXMLString([In()] [MarshalAs(UnmanagedType.BStr)] string bstrXML);
    }

    /// <summary>
    /// Protocol-input wrapper, the last of the classes that share the five-member XML layout.
    /// </summary>
    [TypeLibType(((short)(2)))]
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("EA437139-683B-44E8-841D-604E112ADAB0")]
    [ComImport()]
    public class EDFProtocolInputParamsClass : IEDFProtocolInputParams, EDFProtocolInputParams {

        [DispId(1)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void ToXMLFile([In()] [MarshalAs(UnmanagedType.BStr)] string bstrFileName);

        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string ToXMLString();

        [DispId(3)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetXMLSchema();

        [DispId(4)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void FromXMLFile([In()] [MarshalAs(UnmanagedType.BStr)] string bstrFileName);

        /// <summary>
        /// Completes the read side of this class. Its DispId 5 matches FromXMLString in every
        /// sibling class, so late-bound code can call it the same way on any of them.
        /// </summary>
        [DispId(5)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void FromXMLString([In()] [MarshalAs(UnmanagedType.BStr)] string bstrXML);
    }
}
