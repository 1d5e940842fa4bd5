namespace Brinofen.Common.MessageNet
{
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class LodgeSoapClient : System.ServiceModel.ClientBase<LodgeSoap>, LodgeSoap {

        public LodgeSoapClient() {
        }

        public LodgeSoapClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }

        public LodgeSoapClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }

        public LodgeSoapClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }

        public LodgeSoapClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }

        public string LodgeSMSMessage(string Username, string Pwd, string PhoneNumber, string PhoneMessage) {
            return base.Channel.LodgeSMSMessage(Username, Pwd, PhoneNumber, PhoneMessage);
        }

        public string LodgeWAPPush(string Username, string Pwd, string PhoneNumber, string ApplicationName, string URL) {
            return base.Channel.LodgeWAPPush(Username, Pwd, PhoneNumber, ApplicationName, URL);
        }

        public string LodgeSMSMessageWithReply(string Username, string Pwd, string PhoneNumber, string PhoneMessage, string ReplyType, string ReplyPath) {
            return base.Channel.LodgeSMSMessageWithReply(Username, Pwd, PhoneNumber, PhoneMessage, ReplyType, ReplyPath);
        }

        public System.Xml.XmlNode LodgeSMSMessageWithReplyXML(string Username, string Pwd, string PhoneNumber, string PhoneMessage, string ReplyType, string ReplyPath) {
            return base.Channel.LodgeSMSMessageWithReplyXML(Username, Pwd, PhoneNumber, PhoneMessage, ReplyType, ReplyPath);
        }

        public System.Xml.XmlNode GetMessageStatusXML(string Username, string Pwd, string MsgID) {
            return base.Channel.GetMessageStatusXML(Username, Pwd, MsgID);
        }

        public string LodgeRENVATECMessage(string Username, string Pwd, string PhoneNumber, string RENVATECSubject, string RENVATECMessageText, string FileName, string RENVATECContentBase64) {
            return base.Channel.LodgeRENVATECMessage(Username, Pwd, PhoneNumber, RENVATECSubject, RENVATECMessageText, FileName, RENVATECContentBase64);
        }

        public string LodgeMultiRENVATECMessage(string Username, string Pwd, string PhoneNumber, string RENVATECSubject, string RENVATECMessageText, string FileName, string RENVATECContentBase64, string FileName2, string RENVATECContent2Base64, string FileName3, string RENVATECContent3Base64) {
            return base.Channel.LodgeMultiRENVATECMessage(Username, Pwd, PhoneNumber, RENVATECSubject, RENVATECMessageText, FileName, RENVATECContentBase64, FileName2, RENVATECContent2Base64, FileName3, RENVATECContent3Base64);
        }

        public System.Xml.XmlNode LodgeMultiRENVATECMessageXML(System.Xml.XmlNode docXML) {
            return base.Channel.LodgeMultiRENVATECMessageXML(docXML);
        }

        public System.Xml.XmlNode LodgeMultiRENVATECMessageXMLMSGID(System.Xml.XmlNode docXML) {
            return base.Channel.LodgeMultiRENVATECMessageXMLMSGID(docXML);
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        LodgeFAXMessageXMLResponse LodgeSoap.LodgeFAXMessageXML(LodgeFAXMessageXMLRequest request) {
            return base.Channel.LodgeFAXMessageXML(request);
        }

        public System.Xml.XmlNode LodgeFAXMessageXML(string Username, string Pwd, string FaxNumber, string FaxSubject, string CoverPageText, string FileName, byte[] objFile, string FileName2, byte[] objFile2, string FileName3, byte[] objFile3) {
            LodgeFAXMessageXMLRequest inValue = new LodgeFAXMessageXMLRequest();
            inValue.Username = Username;
            inValue.Pwd = Pwd;
            inValue.FaxNumber = FaxNumber;
            inValue.FaxSubject = FaxSubject;
            inValue.CoverPageText = CoverPageText;
            inValue.FileName = FileName;
            inValue.objFile = objFile;
            inValue.FileName2 = FileName2;
            inValue.objFile2 = objFile2;
            inValue.FileName3 = FileName3;
            inValue.objFile3 = objFile3;
            LodgeFAXMessageXMLResponse retVal = ((LodgeSoap)(this)).LodgeFAXMessageXML(inValue);
            return retVal.LodgeFAXMessageXMLResult;
        }

        public string LodgeRENVATECMessageByURL(string Username, string Pwd, string PhoneNumber, string RENVATECSubject, string RENVATECMessageText, string URL) {
            return base.Channel.LodgeRENVATECMessageByURL(Username, Pwd, PhoneNumber, RENVATECSubject, RENVATECMessageText, URL);
        }

        public System.Xml.XmlNode LodgeXML(System.Xml.XmlNode docXML) {
            return base.Channel.LodgeXML(docXML);
        }

        public System.Xml.XmlNode LodgeXMLbyArg(string strdocXML) {
            return base.Channel.LodgeXMLbyArg(strdocXML);
        }
    }
}
