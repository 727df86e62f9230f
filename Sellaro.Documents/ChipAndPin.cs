namespace Sellaro.Common.ChipAndPin
{
	// Used by ReceiptData here and by BelvoTia's AppDetails and type mappings; the files name
	// no members, so values travel as plain numbers.
	public enum TransactionSourceEnum
	{
	}

	public enum ChipAndPinProvider
	{
	}

	public enum ChipAndPinResponseStatus
	{
	}
}
