/*
 * Keeps the Windows local clock set from a network timestamp. Main builds hourly "HH00" marks and
 * hands them to SyncTime, which fetches a time through GetDate and then, once a second, prints it,
 * writes it to the clock through SetDate and advances its own copy by one second. Whenever the
 * advanced time's HHmm matches a mark, the copy is fetched again. GetDate falls back to the
 * machine's own clock on any failure. NTP separately reads a time text from a list of TCP servers
 * and prints it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Runtime.InteropServices;

namespace TimeService
{
    class Program
    {
        [DllImport("kernel32.dll")]
        private static extern bool SetLocalTime(ref SYSTEMTIME time);

        static void Main(string[] args)
        {
            // Produces "0000", "0100" … "2300", one entry per hour.
            List<string> list = new List<string>();
            for (int i = 0; i < 24; i++)
            {
                list.Add(i.ToString().PadLeft(2, '0') + "00");
            }
            try
            {
                SyncTime(list);
            }
            catch
            {
                // Any exception from SyncTime leads to a 60-second pause and one more call.
                Console.WriteLine("授时服务故障，60秒后自动重试！" + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                System.Threading.Thread.Sleep(60000);
                SyncTime(list);
            }
        }
        /// <summary>
        /// Runs forever. Because a mark matches a whole minute, every second from 13:00:00 to
        /// 13:00:59 triggers a fresh fetch, while the other 59 minutes run on the local one-second
        /// count.
        /// </summary>
        private static void SyncTime(List<string> list)
        {
            DateTime currentTime = GetDate();
            while (true)
            {
                Console.WriteLine("示例软件，授时服务工具，请勿关闭，谢谢！" + currentTime.ToString("yyyy-MM-dd HH:mm:ss"));

                SetDate(currentTime);
                System.Threading.Thread.Sleep(1000);
                currentTime = currentTime.AddSeconds(1);

                if (list.Contains(currentTime.ToString("HHmm")))
                {
                    currentTime = GetDate();
                }
            }
        }

        /// <summary>
        /// The eight 16-bit fields follow the Win32 SYSTEMTIME layout, so their order must stay as
        /// it is for SetLocalTime to read them.
        /// </summary>
        private struct SYSTEMTIME
        {
            public short year;
            public short month;
            public short dayOfWeek;//一周中的第几天 
            public short day;
            public short hour;
            public short minute;
            public short second;
            public short milliseconds;
        }
        private static DateTime GetDate()
        {
            try
            {
                // The |= adds TLS 1.2 to the protocols already enabled rather than replacing them.
                ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls12;
                string response = Get("https://api.m.taobao.com/rest/api3.do?api=mtop.common.getTimestamp");
                Regex r = new Regex(@"[^0-9]");
                long time;
                // Takes the fourth comma-separated field and strips every non-digit. An empty or
                // short response makes the index throw, which the catch turns into DateTime.Now.
                if (!long.TryParse(r.Replace(response.Split(',')[3], string.Empty), out time))
                {
                    return DateTime.Now;
                }
                // The value is taken as milliseconds since 1970 UTC. At 10,000 ticks per
                // millisecond, 1000 ms becomes 10,000,000 ticks, one second. The result is then
                // converted to local time.
                return TimeZone.CurrentTimeZone.ToLocalTime(new System.DateTime(1970, 1, 1).AddTicks(time * 10000));
            }
            catch
            {
                return DateTime.Now;
            }
        }
        public static string Get(string url)
        {
            var HttpRequest = (HttpWebRequest)WebRequest.Create(url);
            // Errors from creating the request or getting the response are thrown to the caller.
            // Only read errors become an empty string.
            var myResponse = (HttpWebResponse)HttpRequest.GetResponse();
            var myResponseStream = myResponse.GetResponseStream();
            try
            {
                using (var myStreamReader = new System.IO.StreamReader(myResponseStream))
                    return myStreamReader.ReadToEnd();
            }
            catch
            {
                return string.Empty;
            }
            finally
            {
                myResponseStream.Close();
            }
        }

        private static void NTP()
        {
            // Connects over TCP on port 13 to the first listed host that accepts. It uses the
            // first DNS address of each host and keeps the last error message.
            int port = 13;
            List<string> serverList = new List<string>();
            serverList.Add("ntp1.aliyun.com");
            serverList.Add("ntp2.aliyun.com");
            serverList.Add("ntp3.aliyun.com");
            serverList.Add("ntp4.aliyun.com");
            serverList.Add("ntp5.aliyun.com");
            serverList.Add("ntp6.aliyun.com");
            serverList.Add("ntp7.aliyun.com");
            serverList.Add("0.cn.pool.ntp.org");
            serverList.Add("cn.ntp.org.cn");
            serverList.Add("time.windows.com");
            serverList.Add("time-a.nist.gov");
            serverList.Add("time-b.nist.gov");


            Socket socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
            socket.ReceiveTimeout = 3000;
            string error = "";
            foreach (string server in serverList)
            {
                try
                {
                    IPHostEntry hostEntryInfo = Dns.GetHostEntry(server);
                    IPAddress address = hostEntryInfo.AddressList[0];
                    IPEndPoint iep = new IPEndPoint(address, port);
                    socket.Connect(iep);
                    if (socket.Connected)
                    {
                        break;
                    }
                }
                catch (Exception e)
                {
                    error = e.Message;
                }
            }

            if (!socket.Connected)
            {
                Console.WriteLine("时间服务器连接失败！/r错误信息：" + error, "系统提示");
                socket.Close();
                return;
            }

            byte[] data = new byte[1024];
            int ret;
            int totalLength = 0;
            var mStringBuilder = new StringBuilder();
            Encoding encoding = Encoding.UTF8;

            try
            {
                // Reads until the server closes the connection and Receive returns 0. A 3-second
                // silence makes Receive throw, and the finally still closes the socket.
                while ((ret = socket.Receive(data, 0, 1024, SocketFlags.None)) > 0)
                {
                    totalLength += ret;
                    mStringBuilder.Append(encoding.GetString(data, 0, ret));
                }
            }
            finally
            {
                socket.Close();
            }
            string mString = mStringBuilder.ToString();
            string[] mTime = mString.Split(new[] { ' ' });
            Console.WriteLine(mStringBuilder);
            Console.ReadKey();
        }

        private static bool SetDate(DateTime dt)
        {
            SYSTEMTIME st;
            st.year = (short)dt.Year;
            st.month = (short)dt.Month;
            // The DayOfWeek cast gives Sunday as 0.
            st.dayOfWeek = (short)dt.DayOfWeek;
            st.day = (short)dt.Day;
            st.hour = (short)dt.Hour;
            st.minute = (short)dt.Minute;
            st.second = (short)dt.Second;
            st.milliseconds = (short)dt.Millisecond;
            return SetLocalTime(ref st);
        }
    }
}
