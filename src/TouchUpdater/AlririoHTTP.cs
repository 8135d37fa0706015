using System;
using System.Net;
using System.Text;

namespace SolneRen
{
    /// <summary>
    /// Fetches the update list from the download server that UpdaterControl downloads the updates from.
    /// </summary>
    public static class AlririoHTTP
    {
        private const String UpdateListUrl = "http://download.example/GDFiles/UpdateList.xml";

        /// <summary>
        /// Returns the update list's text. On failure szErrorMsg gets the HTTP status number, or
        /// else the exception's message; on success it is empty.
        /// </summary>
        public static String GetXmlData(ref String szErrorMsg)
        {
            szErrorMsg = String.Empty;
            try
            {
                using (WebClient client = new WebClient())
                {
                    client.Encoding = Encoding.UTF8;
                    return client.DownloadString(UpdateListUrl);
                }
            }
            catch (WebException ex) when (ex.Response is HttpWebResponse)
            {
                szErrorMsg = ((int)((HttpWebResponse)ex.Response).StatusCode).ToString();
            }
            catch (Exception ex)
            {
                szErrorMsg = ex.Message;
            }
            return String.Empty;
        }
    }
}
