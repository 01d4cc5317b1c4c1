/*
 * Locks and unlocks cores, and the pupils or personnel on them, and switches pupil single use,
 * always for a list of core IDs. Each of the eight public methods only names an endpoint and hands
 * it to one private helper. That helper sends the IDs as a PATCH body and reports whether the
 * reply status was OK. No reply body is read, so callers learn success or failure but no details.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;

namespace GallaLia.Core
{
    public static class LockingFunctions
    {
        public static bool LockCoresByID(NetworkInfo networkInfo, IEnumerable<Guid> ids)
        {
            return RunGenericLockingWebRequest(networkInfo, ids, "LockCoresByID");
        }

        public static bool UnlockCoresByID(NetworkInfo networkInfo, IEnumerable<Guid> ids)
        {
            return RunGenericLockingWebRequest(networkInfo, ids, "UnlockCoresByID");
        }

        public static bool LockPupilsForCoresByID(NetworkInfo networkInfo, IEnumerable<Guid> ids)
        {
            return RunGenericLockingWebRequest(networkInfo, ids, "LockPupilsForCoresByID");
        }

        public static bool UnlockPupilsForCoresByID(NetworkInfo networkInfo, IEnumerable<Guid> ids)
        {
            return RunGenericLockingWebRequest(networkInfo, ids, "UnlockPupilsForCoresByID");
        }

        public static bool LockPersonnelForCoresByID(NetworkInfo networkInfo, IEnumerable<Guid> ids)
        {
            return RunGenericLockingWebRequest(networkInfo, ids, "LockPersonnelForCoresByID");
        }

        public static bool UnlockPersonnelForCoresByID(NetworkInfo networkInfo, IEnumerable<Guid> ids)
        {
            return RunGenericLockingWebRequest(networkInfo, ids, "UnlockPersonnelForCoresByID");
        }

        public static bool EnablePupilsForSingleUseForCoresByID(NetworkInfo networkInfo, IEnumerable<Guid> ids)
        {
            return RunGenericLockingWebRequest(networkInfo, ids, "EnablePupilsForSingleUseForCoresByID");
        }

        public static bool DisablePupilsForSingleUseForCoresByID(NetworkInfo networkInfo, IEnumerable<Guid> ids)
        {
            return RunGenericLockingWebRequest(networkInfo, ids, "DisablePupilsForSingleUseForCoresByID");
        }

        /// <summary>
        /// Every public method goes through this helper, so changing the method, the body or the
        /// success test here changes all eight calls at once.
        /// </summary>
        private static bool RunGenericLockingWebRequest(NetworkInfo networkInfo, IEnumerable<Guid> ids, string endpoint)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "PATCH", endpoint, true);
            Helpers.WriteToWebRequest(request, ids);
            var result = Helpers.RunWebRequest(request);
            // A reply of 204 No Content or 202 Accepted compares unequal to OK and returns false.
            return result == HttpStatusCode.OK;
        }
    }
}
