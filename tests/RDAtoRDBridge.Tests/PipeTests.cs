/*
 * Runs a named-pipe server loop on a background thread in the test process and checks the request
 * and response framing of Protocol end to end through RDAIPCClient. The loop serves three
 * connections in turn: two ExecuteXMLQuery calls from the client and one hand-written bad header.
 * Each connection is answered with a serialized one-row result set, or with FAIL carrying the
 * exception text. The second test gives the client an integer with no server behind it and expects
 * a null result and a TimeoutException in Error.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Pipes;
using System.Threading;
using Sage.BI.Data.MemoryDB;
using Sage.BI.ExcelFunctions.RDAtoRDBridge;
using Xunit;

namespace RDAtoRDBridge.Tests
{
    public class PipeTests
    {
        [Fact]
        public void RDAIPCClientRequest_IsAnsweredThroughProtocol_ByServerLoop()
        {
            // The pipe RDAIPCClient() calls: the add-in's server in this same process.
            var server = new NamedPipeServerStream("RDASERVER_0bf6a1a8-6a88-4653-ab43-01fc8f248c93_" + Process.GetCurrentProcess().Id,
                PipeDirection.InOut, 1, Protocol.TransmissionMode, PipeOptions.Asynchronous, 10, 10);
            // Written on the server thread and read by the test once the client has its response.
            Request seen = null;
            var loop = new Thread(() =>
            {
                // As 031's IPCServer: one request and one response per connection, errors answered as FAIL.
                for (int i = 0; i < 3; i++)
                {
                    // Blocks until a client connects; the three iterations match the three
                    // connections the test makes, which lets loop.Join return.
                    server.WaitForConnection();
                    byte[] rc;
                    try
                    {
                        // Throws on a bad header, and the catch below turns that into a FAIL
                        // response.
                        seen = Protocol.GetRequest(server);
                        var rs = new Factory().NewResultSet(new[] { "Acc", "Desc" });
                        rs.AddRow(new object[] { "1000", null });
                        rc = Protocol.MakeResponseMessage(Response.ResponseTypes.SUCCESS, Serializer.SerializeResultSetToXML(rs));
                    }
                    catch (Exception ex) { rc = Protocol.MakeResponseMessage(Response.ResponseTypes.FAIL, ex.Message); }
                    server.Write(rc, 0, rc.Length);
                    // Waits until the client has read the reply before disconnecting, so the reply
                    // is not cut off.
                    Protocol.WaitForPipeDrain(server);
                    server.Disconnect();
                }
            });
            loop.Start();

            // A body longer than one 4096-byte chunk, with multi-byte UTF-8 characters.
            var query = "<query>" + new string('\u00e9', 3000) + "</query>";
            var client = new RDAIPCClient();
            var result = client.ExecuteXMLQuery(query);
            Assert.Null(client.Error);
            Assert.Equal(Request.RequestTypes.ExecuteXMLQuery, seen.RequestType);
            // The full body comes back unchanged, so the chunked transfer and the UTF-8 decoding
            // keep every character.
            Assert.Equal(query, seen.Data);
            Assert.Equal(new object[] { "1000", null }, result.Rows[0].Values);
            // The same client serves a second request on a new connection.
            Assert.NotNull(client.ExecuteXMLQuery(query));

            // A header with a negative length is refused by the server side.
            using (var raw = new NamedPipeClientStream("RDASERVER_0bf6a1a8-6a88-4653-ab43-01fc8f248c93_" + Process.GetCurrentProcess().Id))
            {
                raw.Connect(5000);
                // A length of -1 followed by another four-byte value; GetRequest rejects it on the
                // server thread.
                raw.Write(BitConverter.GetBytes(-1), 0, 4);
                raw.Write(BitConverter.GetBytes(1), 0, 4);
                var response = Protocol.GetResponse(raw);
                Assert.Equal(Response.ResponseTypes.FAIL, response.ResponseType);
                Assert.Equal("Invalid message length: -1", response.Data);
            }
            // Returns after the third connection has been served.
            loop.Join();
            server.Close();
        }

        [Fact]
        public void RDAIPCClient_WithNoServer_ReportsTimeout()
        {
            // No server listens under this number, so the connection attempt times out.
            var client = new RDAIPCClient(424243);
            Assert.Null(client.ExecuteXMLQuery("<query/>"));
            Assert.IsType<TimeoutException>(client.Error);
        }
    }
}
