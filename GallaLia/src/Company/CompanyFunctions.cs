/*
 * Calls the server's company endpoints, mapping each method to one path whose parameters are
 * formatted straight into the URL. Most calls are synchronous and return either deserialized
 * company data or a string dictionary reply; only the personnel lookup is awaited through
 * Helpers.GetResultAsync. Calls that add data write the object as the request body before reading
 * the reply, while fetch, delete and link calls carry everything in the path.
 */
using SelvoNia.Structures;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;

namespace GallaLia.Company
{
    public static class CompanyFunctions
    {
        public static IEnumerable<SelvoNia.Company> GetCompanyList(NetworkInfo networkInfo, bool includeDisabled)
        {
            // A bool formats as True or False, so the path reads GetCompanyList/True when
            // includeDisabled is set.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", string.Format("GetCompanyList/{0}", includeDisabled), true);
            var result = Helpers.GetResult<IEnumerable<SelvoNia.Company>>(request);
            return result;
        }

        public static Dictionary<string, string> AddCompany(NetworkInfo networkInfo, SelvoNia.Company company)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "PUT", "AddCompany", true);
            Helpers.WriteToWebRequest(request, company);
            var result = Helpers.GetResult<Dictionary<string, string>>(request);
            return result;
        }

        public static Dictionary<string, string> DeleteCompany(NetworkInfo networkInfo, Guid companyId)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "DELETE", string.Format("DeleteCompany/{0}", companyId), true);
            var result = Helpers.GetResult<Dictionary<string, string>>(request);
            return result;
        }

        /// <summary>
        /// Here companyId is a string inserted as given, while delete and personnel lookup take a
        /// Guid.
        /// </summary>
        public static IEnumerable<SelvoNia.ExtendedCompany> GetExtendedCompany(NetworkInfo networkInfo, string companyId)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", string.Format("GetExtendedCompany/{0}", companyId), true);
            var result = Helpers.GetResult<IEnumerable<SelvoNia.ExtendedCompany>>(request);
            return result;
        }

        public static Dictionary<string, string> AddExtendedCompany(NetworkInfo networkInfo, SelvoNia.ExtendedCompany extendedCompany)
        {
            // string.Format with no placeholders returns its literal unchanged, so the path is
            // just AddExtendedCompany.
            var request = Helpers.CreateWebRequest(networkInfo, "PUT", string.Format("AddExtendedCompany"), true);
            Helpers.WriteToWebRequest(request, extendedCompany);
            var result = Helpers.GetResult<Dictionary<string, string>>(request);
            return result;
        }

        public static async Task<IEnumerable<DBSRecord>> GetCompanyPersonnel(NetworkInfo networkInfo, Guid companyId)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", string.Format("GetCompanyPersonnel/{0}", companyId), true);
            // This is the only awaited call in this class, so the caller receives a Task rather
            // than the list itself.
            var result = await Helpers.GetResultAsync<IEnumerable<DBSRecord>>(request);
            return result;
        }

        public static Dictionary<string, string> AddDbsRecordToCompany(NetworkInfo networkInfo, Guid companyId, string dbsId)
        {
            // Linking a DBS record is sent as a GET with both identifiers in the path and no body,
            // e.g. AddDbsRecordToCompany/{company Guid}/{dbsId}.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", string.Format("AddDbsRecordToCompany/{0}/{1}", companyId, dbsId), true);
            var result = Helpers.GetResult<Dictionary<string, string>>(request);
            return result;
        }
    }
}
