using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using SelvoNia;

namespace GallaLia
{
    /// <summary>
    /// These paths carry no leading slash, unlike those in ActiveDirectory, so how they join the
    /// base URL depends on CreateWebRequest.
    /// </summary>
    public static class AssetFunctions
    {
        /// <summary>
        /// This function returns a list of all unavailable bookings that have led to an offsite asset being created.
        /// </summary>
        /// <param name="networkInfo">The network information of the server you want to connect to.</param>
        /// <returns>
        /// A list of offsite assets
        /// </returns>
        public static async Task<IEnumerable<OffsiteAsset>> GetOffsiteAssetsAsync(NetworkInfo networkInfo)
        {
            // The trailing slash is part of the path sent to the API and must match its route.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", "GetOffsiteAssets/", true);
            return await Helpers.GetResultAsync<IEnumerable<OffsiteAsset>>(request);
        }
        /// <summary>
        /// Adds an offsite asset.
        /// </summary>
        /// <param name="networkInfo">The network information of the server you want to connect to.</param>
        /// <param name="offsiteAsset">The offsite asset to add.</param>
        /// <returns>
        /// A Dictionary containing the response of the operation
        /// </returns>
        public static async Task<Dictionary<string, string>> AddOffsiteAssetAsync(NetworkInfo networkInfo,
            OffsiteAsset offsiteAsset)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "PUT", "AddOffsiteAsset", true);
            // The body must be written before GetResultAsync sends the request, since a request's
            // body cannot be written after it has been sent.
            await Helpers.WriteToWebRequestAsync(request, offsiteAsset);
            return await Helpers.GetResultAsync<Dictionary<string, string>>(request);
        }
        /// <summary>
        /// Deletes an offsite asset.
        /// </summary>
        /// <param name="networkInfo">The network information of the server you want to connect to.</param>
        /// <param name="id">The ID of the item you are trying to delete</param>
        /// <returns>
        /// A Dictionary containing the response of the operation
        /// </returns>
        public static async Task<Dictionary<string, string>> DeleteOffsiteAssetAsync(NetworkInfo networkInfo, int id)
        {
            // The int id is placed directly in the path, for example 42 gives
            // "DeleteOffsiteAsset/42".
            var request = Helpers.CreateWebRequest(networkInfo, "DELETE", $"DeleteOffsiteAsset/{id}", true);
            return await Helpers.GetResultAsync<Dictionary<string, string>>(request);
        }
        /// <summary>
        /// Obtains a list of bookable assets
        /// </summary>
        /// <param name="networkInfo">The network information of the server you want to connect to.</param>
        /// <returns>A list of assets.</returns>
        public static async Task<IEnumerable<Asset>> GetAssetsAsync(NetworkInfo networkInfo)
        {
            // This route returns only bookable assets, so the list is not a full inventory.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", "GetBookableAssets/", true);
            return await Helpers.GetResultAsync<IEnumerable<Asset>>(request);
        }
        /// <summary>
        /// Fetches an assets photo.
        /// </summary>
        /// <param name="id">The unique id of the photo you would like to fetch.</param>
        /// <returns>An AssetPhoto object.</returns>
        public static async Task<AssetPhoto> GetAssetPhotoAsync(NetworkInfo networkInfo, Guid id)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", $"GetAssetPhoto/{id}", true);
            return await Helpers.GetResultAsync<AssetPhoto>(request);
        }
        /// <summary>
        /// The function takes in an asset id, an owner id, and an optional location id, and updates the asset
        /// </summary>
        /// <param name="networkInfo">Contains the server, port number, and username/password for the API.</param>
        /// <param name="assetId">The ID of the asset you want to update.</param>
        /// <param name="ownerId">The ID of the user who owns the asset.</param>
        /// <param name="locationId">The ID of the new location you want to move the asset to.</param>
        /// <returns>
        /// A Dictionary containing the response of the operation
        /// </returns>
        public static async Task<Dictionary<string, string>> UpdateAssetAsync(NetworkInfo networkInfo, Guid assetId,
            Guid ownerId, Guid? locationId = null)
        {
            // A null locationId interpolates as an empty string, leaving a trailing slash:
            // "UpdateAsset/{assetId}/{ownerId}/". The route must accept that form to mean no
            // location change.
            var request = Helpers.CreateWebRequest(networkInfo, "PUT", $"UpdateAsset/{assetId}/{ownerId}/{locationId}", true);
            return await Helpers.GetResultAsync<Dictionary<string, string>>(request);
        }
    }
}
