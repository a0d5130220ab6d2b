/*
 * Sends one text request over TCP to the PSM server and collects the reply into otvet. The reply
 * begins with up to three bytes holding a decimal number that says how many further Receive calls
 * to make. The bytes from those calls are joined, decoded as UTF-8 and stripped of CRLF pairs. Any
 * failure replaces otvet with an error text naming the server and port.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace psm_u_data
{
    /// <summary>
    /// TCP-клиент для отправки сообщений на PSM-сервер
    /// </summary>
    public class psm_client
    {
        public void SendDataToServer(string server, int port, string query, ref string otvet)
        {
            try
            {
                IPHostEntry ipHostInfo = Dns.GetHostEntry(server);    // имя хоста
                int xx = 1;
                // Uses the second address the host name resolves to; with fewer than two addresses
                // this throws and lands in the catch.
                IPAddress ipAddress = ipHostInfo.AddressList[xx];
                IPEndPoint ipEndPoint = new IPEndPoint(ipAddress, port);

                // Создание TCP/IP сокета.
                Socket sender = new Socket(ipAddress.AddressFamily, SocketType.Stream, ProtocolType.Tcp);

                // Соединение с удаленной точкой
                sender.Connect(ipEndPoint);

                // закодировать данные, которые мы хотим отправить
                byte[] msg = Encoding.UTF8.GetBytes(query);

                // отправить данные на сервер
                int bytesSent4 = sender.Send(msg);
                int max_buffer_rec = 900;
                // объект для хранения данных, полученных от сервера
                byte[] bytes2 = new byte[3];
                int lenres1, lenres;
                // Reads at most three bytes; a header of "2", for example, means two receive
                // rounds. A non-numeric header makes int.Parse throw.
                lenres1 = sender.Receive(bytes2);

                string len5 = Encoding.UTF8.GetString(bytes2, 0, lenres1);
                int LenStr = int.Parse(len5);
                byte[] bytes3 = new byte[max_buffer_rec];
                var strxbytemerge = new List<byte>();
                // The loop counts Receive calls, not bytes.
                for (int j = 0; j < LenStr; j++)
                {
                    lenres = sender.Receive(bytes3, bytes3.Length, SocketFlags.None);
                    // The buffer only ever shrinks, so after a short read every later round
                    // receives at most that many bytes.
                    if (lenres < max_buffer_rec) Array.Resize(ref bytes3, lenres);
                    var blkL = new List<byte>(bytes3);
                    strxbytemerge.AddRange(bytes3);
                }

                if (strxbytemerge.Count > 0)
                {
                    otvet = Encoding.UTF8.GetString(strxbytemerge.ToArray(), 0, strxbytemerge.Count);
                    otvet = otvet.Replace("\r\n", "");
                }

                // освободить сокет
                sender.Shutdown(SocketShutdown.Both);
                sender.Close();
            }
            catch (Exception e)
            {
                otvet = "Сервер не отвечает...\nПроверьте соединение.\n" +
                    "Сервер: " + server.ToString() + "\n" + " порт: " + port.ToString() + "\n" +
                    "ошибка: " + e.Message;
            }

        }

    }
}
