using System;
using System.IO;
using System.IO.Pipes;
using System.Threading;
using Sage.BI.Data.MemoryDB;
using Sage.BI.ExcelFunctions.RDAtoRDBridge;
using Xunit;

namespace RDAtoRDBridge.Tests
{
    // Mono on Linux has no message-mode pipes (ReadMode = Message, IsMessageComplete and
    // WaitForPipeDrain throw PlatformNotSupportedException), so RDAIPCClient's exchange itself
    // cannot run here; the frames it sends and reads go through Protocol over a byte-mode pipe.
    public class PipeTests
    {
        private static string PipeName(int pid)
        {
            return "RDASERVER_0bf6a1a8-6a88-4653-ab43-01fc8f248c93_" + pid;
        }

        [Fact]
        public void Request_IsAnsweredThroughProtocol_ByServerLoop()
        {
            var name = PipeName(424242);
            var server = new NamedPipeServerStream(name, PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous, 10, 10);
            Request seen = null;
            Exception serverError = null;
            var loop = new Thread(() =>
            {
                // What 031's IPCServer does per connection: read one request, answer one response.
                server.WaitForConnection();
                try
                {
                    seen = Protocol.GetRequest(server);
                    var rs = new Factory().NewResultSet(new[] { "Acc", "Desc" });
                    rs.AddRow(new object[] { "1000", null });
                    var rc = Protocol.MakeResponseMessage(Response.ResponseTypes.SUCCESS, Serializer.SerializeResultSetToXML(rs));
                    server.Write(rc, 0, rc.Length);
                    seen = Protocol.GetRequest(server);
                }
                catch (Exception ex) { serverError = ex; }
            });
            loop.Start();

            var client = new NamedPipeClientStream(".", name, PipeDirection.InOut);
            client.Connect(5000);
            // A body longer than one 4096-byte chunk, with multi-byte UTF-8 characters.
            var query = "<query>" + new string('\u00e9', 3000) + "</query>";
            var req = Protocol.MakeRequestMessage(Request.RequestTypes.ExecuteXMLQuery, query);
            client.Write(req, 0, req.Length);
            var response = Protocol.GetResponse(client);
            Assert.Equal(Request.RequestTypes.ExecuteXMLQuery, seen.RequestType);
            Assert.Equal(query, seen.Data);
            Assert.Equal(Response.ResponseTypes.SUCCESS, response.ResponseType);
            var rows = Serializer.DeserializeXMLToResultSet(response.Data).Rows;
            Assert.Equal(new object[] { "1000", null }, rows[0].Values);

            // A header with a negative length is refused by the server side.
            var bad = BitConverter.GetBytes(-1);
            client.Write(bad, 0, 4);
            client.Write(BitConverter.GetBytes(1), 0, 4);
            loop.Join();
            Assert.IsType<InvalidDataException>(serverError);
            client.Close();
            server.Close();
        }

        [Fact]
        public void RDAIPCClient_WithNoServer_ReportsTimeout()
        {
            var client = new RDAIPCClient(424243);
            Assert.Null(client.ExecuteXMLQuery("<query/>"));
            Assert.IsType<TimeoutException>(client.Error);
        }
    }
}
