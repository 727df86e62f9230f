/*
 * Holds the card-payment fields printed on a receipt, such as amount, application and card
 * details, merchant and terminal ids, host response and verification outcome; BankAuthorised
 * reduces the outcome to a yes or no.
 */
using System;
using System.Runtime.Serialization;
using Sellaro.Common.ChipAndPin;

namespace Sellaro.Documents
{
    [Serializable]
    public class ReceiptData
    {
        [DataMember]
        public Decimal Amount { get; set; }

        /// <summary>
        /// The application dates are kept as strings exactly as supplied, not parsed into DateTime.
        /// </summary>
        [DataMember]
        public String ApplEffectiveDate { get; set; }

        [DataMember]
        public String ApplExpirationDate { get; set; }

        [DataMember]
        public String ApplId { get; set; }

        [DataMember]
        public String ApplPAN { get; set; }

        [DataMember]
        public String ApplPANSeqNo { get; set; }

        [DataMember]
        public String ApplPreferredName { get; set; }

        [DataMember]
        public String AuthCode { get; set; }

        [DataMember]
        public String MerchantAddress { get; set; }

        [DataMember]
        public String MerchantName { get; set; }

        [DataMember] 
        public String MerchantId { get; set; }

        [DataMember]
        public Boolean CustomerCopy { get; set; }

        [DataMember]
        public Boolean SignatureSlip { get; set; }

        /// <summary>
        /// Feeds BankAuthorised; its default is None, which counts as not authorised.
        /// </summary>
        [DataMember]
        public ReceiptDiagnosticEnum DiagnosticMessage { get; set; }

        [DataMember]
        public String TerminalId { get; set; }

        [DataMember]
        public DateTime TransactionDateTime { get; set; }

        [DataMember]
        public String TransactionReference { get; set; }

        [DataMember]
        public TransactionSourceEnum TransactionSource { get; set; }

        [DataMember]
        public String TransactionType { get; set; }

        [DataMember]
        public String CardLogo { get; set; }

        [DataMember]
        public String HostResponseCode { get; set; }

        [DataMember]
        public String HostResponseMessage { get; set; }

        /// <summary>
        /// True only for SignatureVerified or PinVerified; every other value, including
        /// PinAndSignatureVerified, None and Declined, gives false.
        /// </summary>
        public Boolean BankAuthorised()
        {
            return DiagnosticMessage == ReceiptDiagnosticEnum.SignatureVerified
                   || DiagnosticMessage == ReceiptDiagnosticEnum.PinVerified;
        }
    }

    public enum ReceiptDiagnosticEnum
    {
        /// <summary>
        /// None is 0, so an unset DiagnosticMessage reads as None; later members count up from it,
        /// making Declined 7.
        /// </summary>
        None = 0,
        PinVerified,
        TransactionVoid,
        SignatureVerified,
        PinAndSignatureVerified,
        NoVerification,
        OtherVerification,
        Declined
    }
}
