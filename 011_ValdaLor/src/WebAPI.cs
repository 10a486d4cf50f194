/*
 * Posts a filter as JSON to a web API and returns the exam date it sends back, or a
 * caller-supplied default when the call returns no content.
 */
using System.Web.Script.Serialization;
using System.Net.Http;
using System.Threading.Tasks;
using System.Net.Http.Formatting;
using Newtonsoft.Json;
using CalreNia;
using System;
using ObraBex;

namespace ValdaLor
{
    class WebAPI
    {
        private class ExamDataFilter
        {
            public string ExamPlaceNo { get; set; }
            public string ExamDateFrom { get; set; }
            public string ExamDateTo { get; set; }
            public string ItemClassName { get; set; }
            public string ExamNo { get; set; }
        }

        private async Task<string> WebAPIPost(string sURL, object oFilter)
        {
            string sRet = "";

            using (var client = new HttpClient())
            {
                // A non-success status returns ""; exceptions from the request itself propagate to
                // the caller.
                HttpResponseMessage response = await client.PostAsJsonAsync(sURL, oFilter);

                if (response.IsSuccessStatusCode)
                {
                    sRet = await response.Content.ReadAsStringAsync();
                }
            }

            return sRet;
        }

        public async Task<string> GetExamDate(string sURL, string sItemClassName, string sExamPlaceNo, string sExamNo, string sDefaultValue)
        {
            // ExamDateFrom and ExamDateTo are never set, so they are sent as null.
            ExamDataFilter oFilter = new ExamDataFilter();
            oFilter.ItemClassName = sItemClassName;
            oFilter.ExamPlaceNo = sExamPlaceNo;
            oFilter.ExamNo = sExamNo;

            string dataJson = await WebAPIPost(sURL, oFilter);
            if (string.IsNullOrEmpty(dataJson))
            {
                return sDefaultValue;
            }
            JavaScriptSerializer serializer = new JavaScriptSerializer();
            // The body is expected to be a JSON string literal; for example, "\"20200722\""
            // deserializes to 20200722.
            String ret = serializer.Deserialize<string>(dataJson);

            return ret;
        }
    }
}
