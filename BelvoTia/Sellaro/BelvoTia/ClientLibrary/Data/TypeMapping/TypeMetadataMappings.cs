using System;
using System.Collections.Generic;
using BelvoTia.Common;
using BelvoTia.Common.Data;
using BelvoTia.Common.Data.CashDrawers;
using BelvoTia.Common.Messages;
using BelvoTia.Common.ChipAndPin;
using Sellaro.Common;
using Sellaro.Common.ChipAndPin;
using Sellaro.Documents;
using BelvoTia.CashDrawers;

namespace Sellaro.BelvoTia.ClientLibrary.Data.TypeMapping
{
	/// <summary>
	/// Mappings of CLR .NET types to JSON .NET metadata
	/// </summary>
	/// <remarks>
	/// Reason for having a class to do this is the site/bootstrapper app communication using JSON is currently broken
	/// as Json .NET by default insists on versioned assembly names however the various types exist within either the
	/// site assembly or the app assembly depending on whether it's serialized in the site assembly/app
	/// </remarks>
	internal class TypeMetadataMappings
	{
		/// <summary>
		/// Keys are CLR types and values are the exact assembly-qualified names written to and read
		/// from the JSON, so the same type resolves whichever assembly serialized it. A value may
		/// name a different namespace or assembly than the key type's own. For example, Money maps
		/// to Sellaro.Common and MSCashDrawer maps to the BelvoTia assembly at version 2.1.0.0.
		/// </summary>
		public Dictionary<Type, string> TypeMappings
		{
			// Returns the same dictionary instance on every call, not a copy. A caller that adds
			// or removes an entry therefore changes what every later lookup through this instance
			// sees; readonly on the field only stops it being reassigned. Keys match the exact
			// Type. A subclass, or a different generic instantiation such as IEnumerable<Printer>
			// instead of List<Printer>, finds no entry. When a key is absent, the indexer throws
			// KeyNotFoundException and TryGetValue returns false.
			get { return _typeMappings; }
		}

		/// <summary>
		/// Each generic List needs its own entry with the element's full name inside the brackets,
		/// because a mapping for the element type alone does not cover the list. When adding a type
		/// that travels in a list, add both entries. The Dictionary initializer throws on a
		/// duplicate key the moment the class is constructed, so every new type must appear only
		/// once.
		/// </summary>
		private readonly Dictionary<Type, string> _typeMappings = new Dictionary<Type, string> {
			{ typeof (AppConfig), "BelvoTia.Common.Data.AppConfig, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (AppDetails), "BelvoTia.Common.Data.AppDetails, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (AppUserSettings), "BelvoTia.Common.AppUserSettings, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (AuthenticateAndOpenGuiMessage), "BelvoTia.Common.Messages.AuthenticateAndOpenGuiMessage, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (CashDrawerMessage), "BelvoTia.Common.Messages.CashDrawerMessage, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (CashDrawerMessage.CashDrawerMessageType), "BelvoTia.Common.Messages.CashDrawerMessage+CashDrawerMessageType, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (ChipAndPinRequestMessage), "BelvoTia.Common.Messages.ChipAndPinRequestMessage, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (ChipAndPinResponseMessage), "BelvoTia.Common.Messages.ChipAndPinResponseMessage, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (ExceptionMessage), "BelvoTia.Common.Messages.ExceptionMessage, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (InstallUpdateMessage), "BelvoTia.Common.Messages.InstallUpdateMessage, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (LogFileMessage), "BelvoTia.Common.Messages.LogFileMessage, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (PingMeMessage), "BelvoTia.Common.Messages.PingMeMessage, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (Printer), "BelvoTia.Common.Data.Printer, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (List<Printer>), "System.Collections.Generic.List`1[[BelvoTia.Common.Data.Printer, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604]], mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089" },
			{ typeof (PrintZenvitoReceiptMessage), "BelvoTia.Common.Messages.PrintZenvitoReceiptMessage, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (PrintMessage), "BelvoTia.Common.Messages.PrintMessage, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (PrintRecieptMessage), "BelvoTia.Common.Messages.PrintRecieptMessage, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (PrintElementReceiptMessage), "BelvoTia.Common.Messages.PrintElementReceiptMessage, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (RegisterMessage), "BelvoTia.Common.Messages.RegisterMessage, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (RequestLogsMessage), "BelvoTia.Common.Messages.RequestLogsMessage, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (ServiceStoppingMessage), "BelvoTia.Common.ServiceStoppingMessage, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (SellaroPrinter), "BelvoTia.Common.Data.SellaroPrinter, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (List<SellaroPrinter>), "System.Collections.Generic.List`1[[BelvoTia.Common.Data.SellaroPrinter, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604]], mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089" },
			{ typeof (SellaroToAppMessage), "BelvoTia.Common.Messages.SellaroToAppMessage, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (StartListeningMessage), "BelvoTia.Common.Messages.StartListeningMessage, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (UpdateServiceDetailsMessage), "BelvoTia.Common.Messages.UpdateServiceDetailsMessage, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (CashDrawer), "Sellaro.Common.CashDrawer, Sellaro.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (List<CashDrawer>), "System.Collections.Generic.List`1[[Sellaro.Common.CashDrawer, Sellaro.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604]], mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089" },
			{ typeof (ChipAndPinProvider), "Sellaro.Common.ChipAndPin.ChipAndPinProvider, Sellaro.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (ChipAndPinResponseStatus), "Sellaro.Common.ChipAndPin.ChipAndPinResponseStatus, Sellaro.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (SellaroPrinterDpi), "BelvoTia.Common.Data.SellaroPrinterDpi, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (global::BelvoTia.Common.Data.Money), "Sellaro.Common.Money, Sellaro.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (MSCashDrawer), "BelvoTia.CashDrawers.MSCashDrawer, BelvoTia, Version=2.1.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (ReceiptVerificationResponse), "BelvoTia.Common.ChipAndPin.ReceiptVerificationResponse, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (CashDrawerStatus), "BelvoTia.Common.Data.CashDrawers.CashDrawerStatus, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (PingMessage), "BelvoTia.Common.Messages.PingMessage, BelvoTia.Common, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (Document), "Sellaro.Documents.Document, Sellaro.Documents, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (List<Document>), "System.Collections.Generic.List`1[[Sellaro.Documents.Document, Sellaro.Documents, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604]], mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089" },
			{ typeof (DocumentElement), "Sellaro.Documents.DocumentElement, Sellaro.Documents, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (List<DocumentElement>), "System.Collections.Generic.List`1[[Sellaro.Documents.DocumentElement, Sellaro.Documents, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604]], mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089" },
			{ typeof (TextElement), "Sellaro.Documents.TextElement, Sellaro.Documents, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (Position), "Sellaro.Documents.Position, Sellaro.Documents, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (BarcodeElement), "Sellaro.Documents.BarcodeElement, Sellaro.Documents, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (BarcodeType), "Sellaro.Documents.BarcodeType, Sellaro.Documents, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (FontStyle), "Sellaro.Documents.FontStyle, Sellaro.Documents, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (ImageElement), "Sellaro.Documents.ImageElement, Sellaro.Documents, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (ImageType), "Sellaro.Documents.ImageType, Sellaro.Documents, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (Orientation), "Sellaro.Documents.Orientation, Sellaro.Documents, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (ReceiptData), "Sellaro.Documents.ReceiptData, Sellaro.Documents, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (ReceiptDiagnosticEnum), "Sellaro.Documents.ReceiptDiagnosticEnum, Sellaro.Documents, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (RotationMode), "Sellaro.Documents.RotationMode, Sellaro.Documents, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" },
			{ typeof (TextTransformEnum), "Sellaro.Documents.TextTransformEnum, Sellaro.Documents, Version=1.0.0.0, Culture=neutral, PublicKeyToken=3fd4d0461f814604" }
		};

	}
}
