// Stand-in for one instrument: it holds the instrument's memory and answers the ASCII frames of
// the library's AsciiProtocol (and HCC, HygroLog binary and slave-cable wrapped ones) from it.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace Instruments
{
    public class Instrument
    {
        private static readonly DateTime Epoch = new DateTime(2000, 1, 1);
        public readonly string Kind;
        public string Serial;
        public int Address = 1;
        public string Language = "English";
        public bool WriteProtected;
        public readonly byte[] Ram = new byte[0x10000];       // HRD / HWR, hex addresses
        public readonly byte[] Eeprom = new byte[0x2000];     // ERD / EWR bank 0, decimal addresses
        public readonly byte[] LanguageBank = new byte[0x2000]; // ERD / EWR bank 1, the language texts
        public readonly int[] BatchSize = new int[8];
        public double Humidity = 45.2, Temperature = 21.4;
        // HygroClip and HL20 logger: status, mode, interval and time in 5 s steps, entry count.
        public int LogStatus, LogMode = 1, LogInterval5 = 12, LogTime5, LogCount;
        private TimeSpan clockOffset;
        private int lastWriteAddress = -1;
        private TcpListener listener;

        public Instrument(string kind, string serial)
        {
            Kind = kind;
            Serial = serial;
            if (kind == "hp23") RecordHp23();
            if (kind == "hygroclip" || kind == "hl20") RecordProbeLog();
        }

        public DateTime Clock { get { return DateTime.Now + clockOffset; } }

        public int Listen(int port)
        {
            listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            new Thread(AcceptLoop) { IsBackground = true }.Start();
            return ((IPEndPoint)listener.LocalEndpoint).Port;
        }

        public void Stop() { listener.Stop(); }

        private void AcceptLoop()
        {
            try
            {
                while (true)
                {
                    TcpClient client = listener.AcceptTcpClient();
                    new Thread(() => Serve(client)) { IsBackground = true }.Start();
                }
            }
            catch (SocketException) { }
            catch (ObjectDisposedException) { }
        }

        // One connection: frames come one after another until the caller closes it.
        private void Serve(TcpClient client)
        {
            using (client)
            using (NetworkStream stream = client.GetStream())
            {
                try
                {
                    int b;
                    bool slave = false;
                    while ((b = stream.ReadByte()) >= 0)
                    {
                        byte[] reply = null;
                        if (b == '|') { slave = true; continue; }
                        if (b == 0x1B)
                        {
                            byte[] header = ReadBytes(stream, 7);
                            int length = header[4] + header[5] * 256;
                            byte[] frame = ReadBytes(stream, length + 2);
                            reply = Handle(Encoding.ASCII.GetString(frame, 0, length), false);
                        }
                        else if (b == '{')
                        {
                            StringBuilder frame = new StringBuilder("{");
                            while ((b = stream.ReadByte()) >= 0 && b != '\r') frame.Append((char)b);
                            reply = Handle(frame.Append('\r').ToString(), slave);
                            slave = false;
                        }
                        if (reply != null) stream.Write(reply, 0, reply.Length);
                    }
                }
                catch (System.IO.IOException) { }
            }
        }

        private static byte[] ReadBytes(NetworkStream stream, int count)
        {
            byte[] buffer = new byte[count];
            for (int n = 0; n < count; )
            {
                int r = stream.Read(buffer, n, count - n);
                if (r <= 0) throw new System.IO.IOException("closed");
                n += r;
            }
            return buffer;
        }

        public static char Checksum(string text)
        {
            return (char)(text.Sum(c => (int)c) % 64 + 32);
        }

        // Takes "{" ID address command [data] checksum CR; returns the reply bytes, or null when
        // the frame is not for this instrument or is damaged.
        public byte[] Handle(string frame, bool slave)
        {
            if (frame.Length < 9 || frame[0] != '{' || frame[frame.Length - 1] != '\r') return null;
            string body = frame.Substring(0, frame.Length - 2);
            char sum = frame[frame.Length - 2];
            if (sum != '}' && sum != Checksum(body)) return null;
            int address = int.Parse(body.Substring(2, 2));
            if (address != Address && address != 99) return null;
            string command = body.Substring(4, 3);
            string data = body.Substring(7).Trim();
            if (command == "HCC")
            {
                command = data.Substring(2, 3);
                data = data.Substring(5).Trim();
            }
            string answer;
            try
            {
                answer = Answer(command, data, slave);
            }
            catch (Exception)
            {
                answer = "ERR";
            }
            string reply = "{" + body[1] + Address.ToString("00") + command.ToLowerInvariant() + (answer.Length > 0 ? " " + answer : "");
            reply += Checksum(reply) + "\r";
            if (slave) reply = frame + reply;
            return Encoding.ASCII.GetBytes(reply);
        }

        private string Answer(string command, string data, bool slave)
        {
            string[] f = data.Split(';');
            switch (command)
            {
                case "HRD":
                    return Hex(Ram, Convert.ToInt32(data.Substring(0, 4), 16), Convert.ToInt32(data.Substring(4, 4), 16));
                case "HWR":
                    // The slave cable carries at most 52 data bytes a frame.
                    if (slave && data.Length > 4 + 2 * 52) return "ERR";
                    lastWriteAddress = Convert.ToInt32(data.Substring(0, 4), 16);
                    for (int i = 4; i + 1 < data.Length; i += 2)
                        Ram[lastWriteAddress + (i - 4) / 2] = Convert.ToByte(data.Substring(i, 2), 16);
                    return "OK";
                case "ERD":
                    {
                        int start = int.Parse(f[1]), length = int.Parse(f[2]);
                        return string.Concat(Enumerable.Range(start, length).Select(a => Bank(f[0])[a] + ";"));
                    }
                case "EWR":
                    for (int i = 2; i < f.Length && f[i].Length > 0; i++) Bank(f[0])[int.Parse(f[1]) + i - 2] = byte.Parse(f[i]);
                    return "OK";
                case "RDS":
                    return Status(data);
                case "RDD":
                    return Measurement();
                case "LGC":
                    return LogControl(f);
                case "TID":
                    clockOffset = Epoch.AddSeconds(double.Parse(f[0])) - DateTime.Now;
                    return "OK";
                case "TST":
                    return Test(int.Parse(f[0]), f.Length > 1 ? f[1] : "");
                case "HCA":
                    return Adjust(int.Parse(f[1]), int.Parse(f[2]), double.Parse(f[3], CultureInfo.InvariantCulture));
                case "REN":
                    if (f[0].Trim() != Serial) return "ERR";
                    Address = int.Parse(f[1]);
                    return "OK";
                default:
                    return "ERR";
            }
        }

        private byte[] Bank(string bank) { return bank == "1" ? LanguageBank : Eeprom; }

        private static string Hex(byte[] memory, int start, int length)
        {
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < length; i++) sb.Append(memory[start + i].ToString("X2"));
            return sb.ToString();
        }

        private string Text(int start, int length)
        {
            return Encoding.ASCII.GetString(Ram, start, length).TrimEnd('\0', ' ', '\r');
        }

        private int Seconds(DateTime time) { return (int)(time - Epoch).TotalSeconds; }

        // ---------------- HP23 ----------------
        private const int LogSettings = 0x200, LogStart = 0x63C0, Properties = 0x40, BatchStart = 9536;

        private int LogBytes()
        {
            int n = 0;
            while (BitConverter.ToInt16(Ram, LogStart + n) != -32768) n += 2;
            return n;
        }

        private string Status(string data)
        {
            if (Kind == "hp23")
            {
                return string.Format("{0};3900;5000;3;1;0;{1};{2};{3};30;1;{4}", Seconds(Clock), Ram[LogSettings],
                    LogBytes(), string.Join(";", BatchSize), Language);
            }
            string status = string.Format("{0}4050;0;{1};1;{2};30;{3};{4};", data, Eeprom[AcquiredCount], LogStatus % 2,
                Language, WriteProtected ? 1 : 0);
            return status + (Kind == "hl20" ? Seconds(Clock) + ";0000" : "0000");
        }

        private string Measurement()
        {
            string description = Text(Properties + 0xB0, 12);
            string probe = "1;{0:0.00};%rH;0;=;{1:0.00};C;0;=;Td;{2};C;0;=;1;V1.2;{3};HC2;0;";
            return string.Format(CultureInfo.InvariantCulture, probe, Humidity, Temperature, "9.05", Serial + "1")
                + string.Format(CultureInfo.InvariantCulture, probe, "50.10", "22.30", "11.47", Serial + "2")
                + "5;0;0;Relay 1;"
                + string.Format("6;23;V2.1;{0};{1};0;", Serial, description);
        }

        private string LogControl(string[] f)
        {
            if (Kind == "hp23")
            {
                Ram[LogSettings] = byte.Parse(f[0]);
                Ram[LogSettings + 1] = byte.Parse(f[1]);
                Ram[LogSettings + 2] = byte.Parse(f[2]);
                BitConverter.GetBytes(ushort.Parse(f[3])).CopyTo(Ram, LogSettings + 4);
                return "OK";
            }
            if (f[0].Length == 0)
                return string.Format("{0};{1};{2};{3};{4};", LogStatus, LogMode, LogInterval5, LogTime5, LogCount);
            LogStatus = int.Parse(f[0]);
            LogMode = int.Parse(f[1]);
            LogInterval5 = int.Parse(f[2]);
            LogTime5 = int.Parse(f[3]);
            return "OK";
        }

        // ---------------- HygroClip and HL20 ----------------
        private const int AcquiredRaw = 678, AcquiredRef = 878, AcquiredTemp = 1078, AcquiredCount = 1282, ClipLog = 2176;

        // HCA parameter 1 is humidity, 2 temperature; action 0 acquires a point, 1 adjusts, 2
        // restores the factory adjustment.
        private string Adjust(int parameter, int action, double reference)
        {
            int count = Eeprom[AcquiredCount];
            if (parameter == 1 && action == 0)
            {
                if (count >= 100) return "ERR";
                BitConverter.GetBytes((short)(Humidity * 100)).CopyTo(Eeprom, AcquiredRaw + count * 2);
                BitConverter.GetBytes((ushort)(reference * 100)).CopyTo(Eeprom, AcquiredRef + count * 2);
                BitConverter.GetBytes((short)(Temperature * 100)).CopyTo(Eeprom, AcquiredTemp + count * 2);
                Eeprom[AcquiredCount]++;
            }
            else if (parameter == 1 && action == 1)
            {
                if (count == 0) return "ERR";
                Humidity = BitConverter.ToUInt16(Eeprom, AcquiredRef + (count - 1) * 2) / 100.0;
                Eeprom[AcquiredCount] = 0;
            }
            else if (parameter == 2 && action == 1)
                Temperature = reference;
            else if (action == 2)
            {
                Humidity = 45.2;
                Temperature = 21.4;
                Eeprom[AcquiredCount] = 0;
            }
            else
                return "ERR";
            return "OK";
        }

        // A stopped log of five entries, one a minute, the time being that of the last entry.
        private void RecordProbeLog()
        {
            byte[] log = Kind == "hl20" ? Ram : Eeprom;
            int start = Kind == "hl20" ? 0 : ClipLog;
            LogCount = 5;
            LogTime5 = Seconds(DateTime.Now) / 5;
            for (int i = 0; i < LogCount; i++)
            {
                int value = (450 + i * 5) + ((210 + i) * 2 + 2000) * 1024;
                log[start + i * 3] = (byte)value;
                log[start + i * 3 + 1] = (byte)(value >> 8);
                log[start + i * 3 + 2] = (byte)(value >> 16);
            }
        }

        private string Test(int test, string parameter)
        {
            if (test == 20) BatchSize[int.Parse(parameter)] = 0;
            if (test == 15 || test == 12) WriteProtected = parameter != "000";
            if (test == 21 && lastWriteAddress >= 1024)
            {
                int area = 1024 + (lastWriteAddress - 1024) / 2048 * 2048;
                Language = Text(area, 13).Split('\r')[0].Trim();
            }
            return "OK";
        }

        // A small recording: a log with a time marker, and entries in batches 1 and 3.
        private void RecordHp23()
        {
            Encoding.ASCII.GetBytes("HP23        ").CopyTo(Ram, Properties + 0xB0);
            BitConverter.GetBytes(0.5f).CopyTo(Ram, Properties + 0xD4);
            Ram[LogSettings] = 1;
            Ram[LogSettings + 2] = 0x1B;
            BitConverter.GetBytes((ushort)60).CopyTo(Ram, LogSettings + 4);
            int marker = Seconds(DateTime.Now.AddHours(-1));
            List<short> words = new List<short> { 4510, 2130, 5005, 2210, 4520, 2135, 5010, 2215 };
            words.AddRange(new[] { (short)(marker & 0xFFFF), (short)(marker >> 16), (short)-32767 });
            words.AddRange(new short[] { 4530, 2140, 5020, 2220, 4540, 2145, 5030, 2225, -32768 });
            for (int i = 0; i < words.Count; i++) BitConverter.GetBytes(words[i]).CopyTo(Ram, LogStart + i * 2);
            foreach (int batch in new[] { 0, 2 })
            {
                BatchSize[batch] = 3 - batch / 2;
                for (int i = 0; i < BatchSize[batch]; i++)
                {
                    int at = BatchStart + batch * 2000 + i * 8;
                    BitConverter.GetBytes(marker + i * 600).CopyTo(Ram, at);
                    BitConverter.GetBytes((short)(4000 + i * 100 + batch)).CopyTo(Ram, at + 4);
                    BitConverter.GetBytes((short)(2000 + i * 50)).CopyTo(Ram, at + 6);
                }
            }
        }
    }
}
