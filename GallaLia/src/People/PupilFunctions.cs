/*
 * Wraps the server's pupil endpoints for lesson marks and timetables. Each method formats any
 * dates, builds one request with Helpers.CreateWebRequest, writes a body for PUT or POST, and
 * reads the reply with Helpers.GetResult. The methods share no state, and the results are returned
 * directly rather than as tasks. The four GetLessonMarks overloads differ only in the query string
 * they add after the same date-range path.
 */
namespace GallaLia.People
{
    using global::System;
    using global::System.Globalization;
    using global::System.Net;
    using SelvoNia.Pupils;
    using global::System.Collections.Generic;
    using SelvoNia;

    /// <summary>
    /// Every method is static and takes NetworkInfo on each call, so the class keeps nothing
    /// between requests.
    /// </summary>
    public class PupilFunctions
    {
        /// <summary>
        /// Dates use the invariant culture with milliseconds, for example 2020-01-02 03:04:05.006,
        /// so the format does not change with the machine's locale.
        /// </summary>
        public static Dictionary<string, string> GetLessonMarks(NetworkInfo networkInfo, DateTime dateFrom, DateTime dateTo)
        {
            // The custom format has no offset or Kind specifier, so a local and a UTC value with
            // the same clock reading give the same text.
            var from = WebUtility.HtmlEncode(dateFrom.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
            var to = WebUtility.HtmlEncode(dateTo.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));

            // HtmlEncode only rewrites HTML-special characters, and this format produces none. For
            // example, 2021-03-04 05:06:07.890 to 2021-03-05 00:00:00.000 gives the path
            // Pupils/LessonMark/2021-03-04 05:06:07.890/2021-03-05 00:00:00.000.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", $"Pupils/LessonMark/{from}/{to}", true);
            return Helpers.GetResult<Dictionary<string, string>>(request);
        }

        /// <summary>
        /// The status is added as a query value without encoding, so it has to be a plain token.
        /// </summary>
        public static Dictionary<string, string> GetLessonMarks(NetworkInfo networkInfo, DateTime dateFrom, DateTime dateTo, string status)
        {
            var from = WebUtility.HtmlEncode(dateFrom.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
            var to = WebUtility.HtmlEncode(dateTo.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));

            // A null status interpolates as an empty string, which leaves a bare "?status=" on the
            // path.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", $"Pupils/LessonMark/{from}/{to}?status={status}", true);
            return Helpers.GetResult<Dictionary<string, string>>(request);
        }

        public static Dictionary<string, string> GetLessonMarks(NetworkInfo networkInfo, DateTime dateFrom, DateTime dateTo, Guid pupilId)
        {
            var from = WebUtility.HtmlEncode(dateFrom.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
            var to = WebUtility.HtmlEncode(dateTo.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));

            // The Guid renders in its default hyphenated form inside the query value.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", $"Pupils/LessonMark/{from}/{to}?pupilId={pupilId}", true);
            return Helpers.GetResult<Dictionary<string, string>>(request);
        }

        /// <summary>
        /// Combines both filters; pupilId comes before status in the query string.
        /// </summary>
        public static Dictionary<string, string> GetLessonMarks(NetworkInfo networkInfo, DateTime dateFrom, DateTime dateTo, Guid pupilId, string status)
        {
            var from = WebUtility.HtmlEncode(dateFrom.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
            var to = WebUtility.HtmlEncode(dateTo.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));

            // Both filters are always present here, so the "&" between them is fixed.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", $"Pupils/LessonMark/{from}/{to}?pupilId={pupilId}&status={status}", true);
            return Helpers.GetResult<Dictionary<string, string>>(request);
        }

        public static Dictionary<string, string> SaveLessonMark(NetworkInfo networkInfo, LessonMark lessonMark)
        {
            // PUT takes the whole mark as the body, with no id in the path.
            var request = Helpers.CreateWebRequest(networkInfo, "PUT", "Pupils/LessonMark", true);

            // The body has to be written before GetResult reads the reply.
            Helpers.WriteToWebRequest(request, lessonMark);

            return Helpers.GetResult<Dictionary<string, string>>(request);
        }

        public static Dictionary<string, string> DeleteLessonMark(NetworkInfo networkInfo, Guid lessonMarkId)
        {
            // Only the id in the path selects the mark, so no body is written.
            var request = Helpers.CreateWebRequest(networkInfo, "DELETE", $"Pupils/LessonMark/{lessonMarkId}", true);

            return Helpers.GetResult<Dictionary<string, string>>(request);
        }

        /// <summary>
        /// Saves the whole list in one POST; an empty list is still sent as a JSON array.
        /// </summary>
        public static Dictionary<string, string> SaveLessonTimetable(NetworkInfo networkInfo, List<Timetable> timetables)
        {
            // This save uses POST, whereas SaveLessonMark uses PUT.
            var request = Helpers.CreateWebRequest(networkInfo, "POST", "Pupils/Timetables", true);

            Helpers.WriteToWebRequest(request, timetables);

            return Helpers.GetResult<Dictionary<string, string>>(request);
        }

        /// <summary>
        /// Unlike the lesson-mark queries, the pupil id is a path segment, so it is always
        /// required.
        /// </summary>
        public static IEnumerable<Timetable> GetLessonTimetables(NetworkInfo networkInfo, DateTime dateFrom, DateTime dateTo, Guid pupilId)
        {
            var from = WebUtility.HtmlEncode(dateFrom.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
            var to = WebUtility.HtmlEncode(dateTo.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));

            // For example, the path ends with the from, to and pupil segments, such as
            // .../2021-03-05 00:00:00.000/{pupilId}.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", $"Pupils/Timetables/{from}/{to}/{pupilId}", true);
            // Callers receive only IEnumerable, so they must copy the result before they can add
            // or index.
            return Helpers.GetResult<IEnumerable<Timetable>>(request);
        }
    }
}
