/*
 * Declares the enums and callback signatures the ftp class uses: the kind of transfer, the data
 * mode, the status reported at the end, and the status and log callbacks.
 */
namespace RENVATEC.Utilities.MMSftp
{
    /// <summary>Stored in the task table as its number.</summary>
    public enum ftpTransferType
    {
        GetFile = 0,
        GetMultipleFiles = 1,
        SendFile = 2,
        SendMultipleFile = 3
    }

    public enum ftpDataTransferMethod
    {
        /// <summary>
        /// Only ASCIIMode selects ASCII; any other value, even an undefined number, transfers
        /// binary.
        /// </summary>
        BinaryMode = 0,
        ASCIIMode = 1
    }

    public enum ftpTransferStatus
    {
        /// <summary>
        /// The ftp class reports only Complete, VerifyCheckPassed and the Error members, never the
        /// Success ones.
        /// </summary>
        None,
        SuccessConnecting,
        SuccessLoggingOn,
        SuccessChangingFolder,
        SuccessReceiving,
        SuccessSending,
        Complete,
        VerifyCheckPassed,
        ErrorConnecting,
        ErrorLoggingOn,
        ErrorChangingFolder,
        ErrorListing,
        ErrorReceiving,
        ErrorSending,
        ErrorRenaming,
        ErrorDeleting
    }

    public delegate bool ftpCallBack(ftpTransferStatus transferStatus);

    public delegate bool ftpLogCallBack(int logLevel, string message);
}
