/*
 * Frames the messages exchanged over named pipes. Each frame is a 4-byte length, then a 4-byte
 * type code, then that many bytes of UTF-8 text, with integers in the machine's byte order.
 * Clients build a request with MakeRequestMessage, write it, call WaitForResponse, then read the
 * reply with GetResponse. GetRequest and MakeResponseMessage are the matching steps on the server
 * stream. TransmissionMode is shared by every caller, and the clients set their ReadMode to it
 * after connecting, so the end-of-message check in ReadMessageData agrees with how the pipe is
 * read.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.IO.Pipes;

namespace Sage.BI.ExcelFunctions.RDAtoRDBridge
{
    public class Protocol
    {
        /// <summary>
        /// Message-mode pipes exist on Windows only; elsewhere (Mono on Unix) both ends stay in byte
        /// mode and each frame is read by its length header.
        /// </summary>
        public static readonly PipeTransmissionMode TransmissionMode =
            Environment.OSVersion.Platform == PlatformID.Win32NT ? PipeTransmissionMode.Message : PipeTransmissionMode.Byte;

        /// <summary>
        /// Waits until the other end has read everything written; byte-mode pipes can't tell.
        /// </summary>
        public static void WaitForPipeDrain(PipeStream pipe)
        {
            if (TransmissionMode == PipeTransmissionMode.Message)
                pipe.WaitForPipeDrain();
        }

        /// <summary>
        /// After a request is written: waits for the server to read it, then busy-waits on
        /// IsMessageComplete (spinning the CPU until the flag is set). In byte mode GetResponse
        /// blocks on the header instead.
        /// </summary>
        internal static void WaitForResponse(NamedPipeClientStream pipe)
        {
            WaitForPipeDrain(pipe);
            if (TransmissionMode == PipeTransmissionMode.Message)
                do { }
                while (!pipe.IsMessageComplete);
        }
 
        /// <summary>
        /// Both enum overloads reduce to the same integer code, and the two enums reuse values 1 to
        /// 5, so the code alone does not say which enum it came from; the two clients keep them
        /// apart by connecting to different pipe names.
        /// </summary>
        internal static byte[] MakeRequestMessage(Request.RequestTypes requestType, String messageText)
        {
            return MakeRequestMessage((int) requestType, messageText);
        }

        internal static byte[] MakeRequestMessage(RDAToRDRequest.RequestTypes requestType, String messageText)
        {
            return MakeRequestMessage((int)requestType, messageText);
        }

        /// <summary>
        /// Builds the frame as length, type, payload. For example, text "abc" with type 1 gives 12
        /// bytes on a little-endian machine: 3,0,0,0 then 1,0,0,0 then the three letters.
        /// </summary>
        private static byte[] MakeRequestMessage(int requestType, String messageText)
        {
            UTF8Encoding encoding = new UTF8Encoding();

            List<byte> messageBytes = new List<byte>();

            // Null or empty text is sent as a zero-length payload with a length header of 0, not
            // treated as an error.
            if (! string.IsNullOrEmpty(messageText))
            {
                messageBytes = encoding.GetBytes(messageText.ToCharArray()).ToList();
            }

            // The header holds the byte count, not the character count; "é" is one character but
            // two UTF-8 bytes, so its header is 2.
            List<byte> requestLength = BitConverter.GetBytes(messageBytes.Count).ToList();
            List<byte> requestTypeBytes = BitConverter.GetBytes(requestType).ToList();

            List<byte> messagesSent = new List<byte>();

            messagesSent.AddRange(requestLength);
            messagesSent.AddRange(requestTypeBytes);
            messagesSent.AddRange(messageBytes);
           
            return messagesSent.ToArray();
        }

        public static byte[] MakeResponseMessage(Response.ResponseTypes responseType, String messageText)
        {
            UTF8Encoding encoding = new UTF8Encoding();
            // Unlike the request builder, this expects non-null text, since calling ToCharArray on
            // null throws.
            List<byte> messageBytes = encoding.GetBytes(messageText.ToCharArray()).ToList();

            List<byte> responseLength = BitConverter.GetBytes(messageBytes.Count).ToList();
            List<byte> responseTypeBytes = BitConverter.GetBytes((int)responseType).ToList();

            List<byte> messagesSent = new List<byte>();

            messagesSent.AddRange(responseLength);
            messagesSent.AddRange(responseTypeBytes);
            messagesSent.AddRange(messageBytes);

            return messagesSent.ToArray();
        }


        public static Request GetRequest(NamedPipeServerStream fromPipeServer)
        {

            byte[] lengthBytes = new byte[5];
            byte[] requestTypeBytes = new byte[5];

            int dataLength = 0;
            int requestType = 0;

            byte[] data = null;
            char[] s = null;
            int charLength = 0;

            System.Text.Decoder d = System.Text.Encoding.UTF8.GetDecoder();

            // Fields are read in the order MakeRequestMessage writes them: length first, then
            // type, then payload. Only the first four bytes of each five-byte buffer are used.
            fromPipeServer.Read(lengthBytes, 0, 4);
            dataLength = BitConverter.ToInt32(lengthBytes, 0);

            fromPipeServer.Read(requestTypeBytes, 0, 4);
            requestType = BitConverter.ToInt32(requestTypeBytes, 0);

            data = ReadMessageData(fromPipeServer, dataLength);
            
            string messageText = "";
            
            // An empty payload yields an empty string without running the decoder.
            if (data.Length > 0)
            {
                s = new char[d.GetCharCount(data, 0, data.Length)];

                charLength = d.GetChars(data, 0, data.Length, s, 0);
                messageText = new string(s, 0, charLength);
            }
         

            // The integer is cast without a range check, so an unknown code becomes an unnamed
            // RequestTypes value.
            return new Request((Request.RequestTypes)requestType, messageText);
        }

        internal static Response GetResponse(NamedPipeClientStream pipeClient)
        {
            byte[] lengthBytes = new byte[5];
            byte[] responseTypeBytes = new byte[5];

            int length = 0;
            int responseType = 0;
            byte[] data = null;
            int charLength = 0;

            System.Text.Decoder d = System.Text.Encoding.UTF8.GetDecoder();

            pipeClient.Read(lengthBytes, 0, 4);
            length = BitConverter.ToInt32(lengthBytes, 0);

            pipeClient.Read(responseTypeBytes, 0, 4);
            responseType = BitConverter.ToInt32(responseTypeBytes, 0);

            data = ReadMessageData(pipeClient, length);

            // An empty payload decodes to an empty string here, since a zero-length array gives
            // zero characters.
            int charCount = d.GetCharCount(data, 0, data.Length);
            char[] ss = new char[charCount];

            charLength = d.GetChars(data, 0, data.Length, ss, 0);
            string messageText = new string(ss, 0, charLength);

            return new Response((Response.ResponseTypes)responseType, messageText); 
        }

        /// <summary>
        /// Reads up to length payload bytes into one array, in chunks of at most 4096. A length of
        /// 10000 reads 4096, 4096 and 1808 bytes; a length of 0 skips the loop and returns an empty
        /// array. The result is shorter than length if the stream ends or a message-mode message
        /// completes first.
        /// </summary>
        private static byte[] ReadMessageData(PipeStream pipe, int length)
        {
            // A negative header is rejected here rather than reaching the array allocation below.
            if (length < 0)
                throw new InvalidDataException("Invalid message length: " + length);

            using (MemoryStream buffer = new MemoryStream())
            {
                byte[] chunk = new byte[Math.Min(length, 4096)];
                int remaining = length;
                while (remaining > 0)
                {
                    int read = pipe.Read(chunk, 0, Math.Min(chunk.Length, remaining));
                    if (read <= 0)
                        break;
                    buffer.Write(chunk, 0, read);
                    remaining -= read;
                    // In message mode the end of the pipe message also ends the payload, so a
                    // header larger than the message does not leave Read waiting for more bytes.
                    if (pipe.ReadMode == PipeTransmissionMode.Message && pipe.IsMessageComplete)
                        break;
                }
                return buffer.ToArray();
            }
        }

        
    }
}
