using System;

namespace RENVATEC.Utilities.MMSftp
{
    // PLACEHOLDER: replaced by the FTP issue's implementation.
    public class ftp
    {
        public bool AsyncGetFile(string userName, string password, string host, short port, string localPath, string remotePath, bool deleteFiles, ftpDataTransferMethod transferMethod, ftpCallBack callBack, ftpLogCallBack logCallBack, bool verify) { throw new NotImplementedException(); }
        public bool AsyncGetMultipleFiles(string userName, string password, string host, short port, string remotePath, string localPath, bool deleteFiles, bool recreateFolderStructure, ftpDataTransferMethod transferMethod, ftpCallBack callBack, ftpLogCallBack logCallBack, bool verify) { throw new NotImplementedException(); }
        public bool AsyncSendFile(string userName, string password, string host, short port, string localPath, string remotePath, bool archiveFiles, ftpDataTransferMethod transferMethod, ftpCallBack callBack, ftpLogCallBack logCallBack) { throw new NotImplementedException(); }
        public bool AsyncSendMultipleFiles(string userName, string password, string host, short port, string localPath, string remotePath, bool archiveFiles, bool safeSend, ftpDataTransferMethod transferMethod, ftpCallBack callBack, ftpLogCallBack logCallBack) { throw new NotImplementedException(); }
    }
}
