namespace Brinofen.Common.MessageNet
{
    using System.CodeDom.Compiler;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.ServiceModel;
    using System.Xml;
    using System.Xml.Serialization;

    #pragma warning disable 1591

    [MessageContractAttribute(WrapperName = "LodgeFAXMessageXML", WrapperNamespace = "http://www.messagenet.com.au/dotnet", IsWrapped = true)]
    [DebuggerStepThroughAttribute()]
    [EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
    [GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class LodgeFAXMessageXMLRequest
    {

        [MessageBodyMember(Namespace = "http://www.messagenet.com.au/dotnet", Order = 0)]
        public string Username;

        [MessageBodyMember(Namespace = "http://www.messagenet.com.au/dotnet", Order = 1)]
        public string Pwd;

        [MessageBodyMember(Namespace = "http://www.messagenet.com.au/dotnet", Order = 2)]
        public string FaxNumber;

        [MessageBodyMember(Namespace = "http://www.messagenet.com.au/dotnet", Order = 3)]
        public string FaxSubject;

        [MessageBodyMember(Namespace = "http://www.messagenet.com.au/dotnet", Order = 4)]
        public string CoverPageText;

        [MessageBodyMember(Namespace = "http://www.messagenet.com.au/dotnet", Order = 5)]
        public string FileName;

        [MessageBodyMember(Namespace = "http://www.messagenet.com.au/dotnet", Order = 6)]
        [XmlElementAttribute(DataType = "base64Binary")]
        public byte[] objFile;

        [MessageBodyMember(Namespace = "http://www.messagenet.com.au/dotnet", Order = 7)]
        public string FileName2;

        [MessageBodyMember(Namespace = "http://www.messagenet.com.au/dotnet", Order = 8)]
        [XmlElementAttribute(DataType = "base64Binary")]
        public byte[] objFile2;

        [MessageBodyMember(Namespace = "http://www.messagenet.com.au/dotnet", Order = 9)]
        public string FileName3;

        [MessageBodyMember(Namespace = "http://www.messagenet.com.au/dotnet", Order = 10)]
        [XmlElementAttribute(DataType = "base64Binary")]
        public byte[] objFile3;

        public LodgeFAXMessageXMLRequest()
        {
        }

        public LodgeFAXMessageXMLRequest(string Username, string Pwd, string FaxNumber, string FaxSubject, string CoverPageText, string FileName, byte[] objFile, string FileName2, byte[] objFile2, string FileName3, byte[] objFile3)
        {
            this.Username = Username;
            this.Pwd = Pwd;
            this.FaxNumber = FaxNumber;
            this.FaxSubject = FaxSubject;
            this.CoverPageText = CoverPageText;
            this.FileName = FileName;
            this.objFile = objFile;
            this.FileName2 = FileName2;
            this.objFile2 = objFile2;
            this.FileName3 = FileName3;
            this.objFile3 = objFile3;
        }
    }

    [MessageContractAttribute(WrapperName = "LodgeFAXMessageXMLResponse", WrapperNamespace = "http://www.messagenet.com.au/dotnet", IsWrapped = true)]
    [DebuggerStepThroughAttribute()]
    [EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
    [GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class LodgeFAXMessageXMLResponse
    {

        [MessageBodyMember(Namespace = "http://www.messagenet.com.au/dotnet", Order = 0)]
        public System.Xml.XmlNode LodgeFAXMessageXMLResult;

        public LodgeFAXMessageXMLResponse()
        {
        }

        public LodgeFAXMessageXMLResponse(System.Xml.XmlNode LodgeFAXMessageXMLResult)
        {
            this.LodgeFAXMessageXMLResult = LodgeFAXMessageXMLResult;
        }
    }
    #pragma warning restore 1591
}
