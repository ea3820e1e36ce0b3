/*
 * Resolves a source address into a direct download address. Addresses containing "baidu" are
 * fetched, and the page text is scraped for the list entry chosen by optionalInfo; every other
 * address is returned unchanged. The scraping keeps the text from the first fs_id marker up to the
 * closing script marker and splits it into entries at each fs_id marker. It then cuts the escaped
 * http URL out of the chosen entry and strips its backslashes.
 */
using System;
using System.Collections.Generic;
using System.Net;

namespace CallaTra_Download_Engine
{
    public static class DownloadHelper
    {
        /// <summary>
        /// 分析地址
        /// </summary>
        /// <param name="srcAddress">要分析的地址</param>
        /// <param name="optionalInfo">可选信息</param>
        /// <returns>分析后的物理地址</returns>
        public static string AnalysisPhysicsAddress(string srcAddress,string optionalInfo)
        {
            string physicsAddress = srcAddress;
            // The match is a case-sensitive substring test anywhere in the address.
            if (srcAddress.IndexOf("baidu") > -1)
            {
                // optionalInfo is read as the zero-based entry index through Convert.ToInt32, so a
                // null string gives 0 and non-numeric text throws before any request is made.
                physicsAddress = BaiduDownloadAddressHandler(srcAddress, Convert.ToInt32(optionalInfo));
            }
            return physicsAddress;
        }
        /// <summary>
        /// 处理百度云网盘地址
        /// </summary>
        private static string BaiduDownloadAddressHandler(string srcAddress, int listIndex)
        {
            string address = srcAddress;
            WebClient wc = new WebClient();
            wc.Proxy = null;
            string content = wc.DownloadString(srcAddress);
            wc.Dispose();
            content = content.Substring(content.IndexOf("{\\\"fs_id\\\":"));
            content = content.Remove(content.IndexOf("]\");/*]]>*/</script>"));
            string[] result = content.Split(new string[] { "{\\\"fs_id\\\":" }, StringSplitOptions.RemoveEmptyEntries);
            // An index at or past the entry count leaves the result as the original source
            // address.
            if (listIndex < result.Length)
            {
                address = result[listIndex];
                address = address.Substring(address.IndexOf("http:\\\\/\\\\/www"));
                address = address.Remove(address.IndexOf("\\\"}"));
                address = address.Replace("\\\\", string.Empty);
            }
            return address;
        }
    }

}
