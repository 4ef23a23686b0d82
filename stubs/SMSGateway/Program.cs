// Stand-in for the SMS gateway, the host program that loads an inbound plug-in: it creates the
// plug-in's public ISMSReceiver class, hands it one inbound message or one delivery receipt and
// prints the number the plug-in returned.
//   SMSGateway <plug-in dll> message <destination> <source> <substitute> <text>
//   SMSGateway <plug-in dll> receipt <destination> <source> <substitute> <raw receipt> <message id>
//              <status> <submit date> <sent date> <receipt date> <original text>
using System;
using System.Linq;
using System.Reflection;
using SMSReceiverLib;

namespace SMSGateway
{
	class Program
	{
		static void Main(string[] args)
		{
			Type type = Assembly.LoadFrom(args[0]).GetExportedTypes().First(t => t.IsClass && typeof(ISMSReceiver).IsAssignableFrom(t));
			ISMSReceiver receiver = (ISMSReceiver)Activator.CreateInstance(type);
			int result = args[1] == "receipt"
				? receiver.ProcessDeliveryReceipt(args[2], args[3], args[4], args[5], int.Parse(args[6]), args[7], DateTime.Parse(args[8]), DateTime.Parse(args[9]), DateTime.Parse(args[10]), args[11])
				: receiver.ProcessInboundMessage(args[2], args[3], args[4], args[5]);
			Console.WriteLine(result);
		}
	}
}
