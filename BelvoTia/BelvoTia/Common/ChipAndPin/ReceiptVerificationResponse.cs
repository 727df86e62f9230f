/*
 * Outcomes a chip-and-pin receipt can report: how the cardholder was verified, or why the
 * transaction did not complete.
 */
namespace BelvoTia.Common.ChipAndPin
{
    public enum ReceiptVerificationResponse
    {
        NoVerification,
        VerifiedByPIN,
        VerifiedByPINAndSignature,
        VerifiedBySignature,
        UnknownVerification,
        TransactionCancelled,
        TransactionDeclined,
        UnknownResponse,
        TransactionReferred
    }
}
