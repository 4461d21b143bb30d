/*
 * Declares the XML contract of the EDF objects as interfaces only, with no code of its own to run.
 * Thirteen I-prefixed interfaces carry all the members, and each class-named partner adds none, so
 * code typed by the class name reaches exactly the same members. Every interface can write itself
 * out as an XML string or file and can give its XML schema. The eleven single-object interfaces
 * can also be filled from an XML string or file. The two collections cannot be filled that way;
 * instead they enumerate, index and add their elements.
 */
namespace SAPbobsCOM {
    // The interfaces that the EDF classes of Interop.SAPbobsCOM.cs name: each holds the members
    // its class implements, and the class-named interface extends it as a coclass interface does.

    public interface IEDFEntriesCollection {
        System.Collections.IEnumerator GetEnumerator();
        /// <summary>
        /// vtIndex is typed object, so one signature accepts any index value an implementing class
        /// chooses to handle. The result is typed as the class-named EDFEntry rather than
        /// IEDFEntry.
        /// </summary>
        EDFEntry Item(object vtIndex);
        /// <summary>
        /// Add takes no argument and returns the new element as an EDFEntry. This collection has no
        /// FromXMLFile or FromXMLString, so it can be written out as XML but not read back from it.
        /// </summary>
        EDFEntry Add();
        void ToXMLFile(string bstrFileName);
        string ToXMLString();
        string GetXMLSchema();
    }
    /// <summary>
    /// Empty body: a type implementing EDFEntriesCollection must still supply all six members of
    /// IEDFEntriesCollection, because it inherits them.
    /// </summary>
    public interface EDFEntriesCollection : IEDFEntriesCollection { }

    public interface IEDFEntryAddLogInputParams {
        void ToXMLFile(string bstrFileName);
        string ToXMLString();
        string GetXMLSchema();
        /// <summary>
        /// The two From members take a file name or an XML string, the same parameters that
        /// ToXMLFile takes and ToXMLString returns. This five-member shape repeats unchanged in
        /// every single-object interface down to IEDFProtocolInputParams.
        /// </summary>
        void FromXMLFile(string bstrFileName);
        void FromXMLString(string bstrXML);
    }
    public interface EDFEntryAddLogInputParams : IEDFEntryAddLogInputParams { }

    public interface IEDFEntry {
        void ToXMLFile(string bstrFileName);
        string ToXMLString();
        string GetXMLSchema();
        void FromXMLFile(string bstrFileName);
        void FromXMLString(string bstrXML);
    }
    public interface EDFEntry : IEDFEntry { }

    public interface IEDFEntryInputParams {
        void ToXMLFile(string bstrFileName);
        string ToXMLString();
        string GetXMLSchema();
        void FromXMLFile(string bstrFileName);
        void FromXMLString(string bstrXML);
    }
    public interface EDFEntryInputParams : IEDFEntryInputParams { }

    public interface IEDFEntryListInputParams {
        void ToXMLFile(string bstrFileName);
        string ToXMLString();
        string GetXMLSchema();
        void FromXMLFile(string bstrFileName);
        void FromXMLString(string bstrXML);
    }
    public interface EDFEntryListInputParams : IEDFEntryListInputParams { }

    public interface IEDFEntryLog {
        void ToXMLFile(string bstrFileName);
        string ToXMLString();
        string GetXMLSchema();
        void FromXMLFile(string bstrFileName);
        void FromXMLString(string bstrXML);
    }
    public interface EDFEntryLog : IEDFEntryLog { }

    public interface IEDFEntryLogInputParams {
        void ToXMLFile(string bstrFileName);
        string ToXMLString();
        string GetXMLSchema();
        void FromXMLFile(string bstrFileName);
        void FromXMLString(string bstrXML);
    }
    public interface EDFEntryLogInputParams : IEDFEntryLogInputParams { }

    public interface IEDFEntryLogsCollection {
        System.Collections.IEnumerator GetEnumerator();
        /// <summary>
        /// Same shape as IEDFEntriesCollection but typed to EDFEntryLog. GetEnumerator still
        /// returns the non-generic IEnumerator, so each item a foreach gets from it is typed object
        /// and needs a cast.
        /// </summary>
        EDFEntryLog Item(object vtIndex);
        EDFEntryLog Add();
        void ToXMLFile(string bstrFileName);
        string ToXMLString();
        string GetXMLSchema();
    }
    public interface EDFEntryLogsCollection : IEDFEntryLogsCollection { }

    public interface IEDFImportEntry {
        void ToXMLFile(string bstrFileName);
        string ToXMLString();
        string GetXMLSchema();
        void FromXMLFile(string bstrFileName);
        void FromXMLString(string bstrXML);
    }
    public interface EDFImportEntry : IEDFImportEntry { }

    public interface IEDFMapping {
        void ToXMLFile(string bstrFileName);
        string ToXMLString();
        string GetXMLSchema();
        void FromXMLFile(string bstrFileName);
        void FromXMLString(string bstrXML);
    }
    public interface EDFMapping : IEDFMapping { }

    public interface IEDFMappingInputParams {
        void ToXMLFile(string bstrFileName);
        string ToXMLString();
        string GetXMLSchema();
        void FromXMLFile(string bstrFileName);
        void FromXMLString(string bstrXML);
    }
    public interface EDFMappingInputParams : IEDFMappingInputParams { }

    public interface IEDFProtocol {
        void ToXMLFile(string bstrFileName);
        string ToXMLString();
        string GetXMLSchema();
        void FromXMLFile(string bstrFileName);
        void FromXMLString(string bstrXML);
    }
    public interface EDFProtocol : IEDFProtocol { }

    public interface IEDFProtocolInputParams {
        void ToXMLFile(string bstrFileName);
        string ToXMLString();
        string GetXMLSchema();
        void FromXMLFile(string bstrFileName);
        void FromXMLString(string bstrXML);
    }
    public interface EDFProtocolInputParams : IEDFProtocolInputParams { }

}
