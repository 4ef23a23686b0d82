// Stand-in for the SMS gateway's type library (SMSReceiverLib): the COM interface the gateway
// calls on an inbound plug-in for every inbound message and delivery receipt.
using System;
using System.Runtime.InteropServices;

namespace SMSReceiverLib
{
	[Guid("72EBBDD1-CCDC-4AFC-82A1-CCFE25459B8A")]
	public interface ISMSReceiver
	{
		int ProcessDeliveryReceipt(string sDestinationAddress, string sSourceAddress, string sSourceSubstitute, string sRawReceip, int lOriginalMessageID, string sOriginalMessageStatus, DateTime dtOriginalMessageSubmitDate, DateTime dtOriginalMessageSentDate, DateTime dtOriginalMessageReceiptDate, string sOriginalMessageText);

		int ProcessInboundMessage(string sDestinationAddress, string sSourceAddress, string sSourceSubstitute, string sMessage);
	}
}
