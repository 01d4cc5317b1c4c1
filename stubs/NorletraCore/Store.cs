// Stand-in for the NorletraCore API (the site's datastore server): the in-memory store.
// Tables of JSON records (the SelvoNia structures' JSON shapes), settings, and each table's
// last update time. Every write stamps its table; reads filter what is held.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace NorletraCore
{
	/// <summary>A request the store cannot serve with what it holds: answered 500 with its Message.</summary>
	public class StandInException : Exception
	{
		public StandInException(string message) : base(message) { }
	}

	/// <summary>One stored record and the time it was last written.</summary>
	public class Row
	{
		public JObject Data;
		public DateTime Updated;
	}

	public class Store
	{
		/// <summary>No route or seed gives this licence: the service's licence check must refuse.</summary>
		public const string AnywhereLicence = "NorleTra Anywhere";

		public readonly Dictionary<string, string> Settings = new Dictionary<string, string>();
		public readonly Dictionary<string, DateTime> Updates = new Dictionary<string, DateTime>();
		private readonly Dictionary<string, List<Row>> _tables = new Dictionary<string, List<Row>>(StringComparer.OrdinalIgnoreCase);

		/// <summary>Seed file: {"Core": {...}, "Settings": {name: value}, "Tables": {table: [records]}}.</summary>
		public static Store Load(JObject seed)
		{
			var store = new Store();
			foreach (var setting in (JObject)seed["Settings"] ?? new JObject())
				store.Settings[setting.Key] = (string)setting.Value;
			store.Stamp("Settings");
			foreach (var table in (JObject)seed["Tables"] ?? new JObject())
			{
				store.Table(table.Key);
				store.Stamp(table.Key);
				foreach (JObject item in table.Value)
					store.Add(table.Key, item);
			}
			return store;
		}

		public List<Row> Table(string name)
		{
			if (!_tables.TryGetValue(name, out var rows))
				_tables[name] = rows = new List<Row>();
			return rows;
		}

		public IEnumerable<JObject> All(string table) => Table(table).Select(r => r.Data);

		/// <summary>The settings and every table, in the seed file's shape (a backup).</summary>
		public JObject ToJson() => new JObject
		{
			["Settings"] = JObject.FromObject(Settings),
			["Tables"] = new JObject(_tables.Select(t => new JProperty(t.Key, new JArray(t.Value.Select(r => r.Data.DeepClone()))))),
		};

		/// <summary>Update times the service reads that change with another table's writes.</summary>
		static readonly Dictionary<string, string> Companion = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
		{
			["PupilEvent"] = "ClubEvent",
			["Visitors"] = "VisitorActivity",
		};

		/// <summary>When the table was last written (MinValue before any write).</summary>
		public DateTime LastUpdate(string table) => Updates.TryGetValue(table, out var when) ? when : DateTime.MinValue;

		public void Stamp(string table)
		{
			Updates[table] = DateTime.Now;
			if (Companion.TryGetValue(table, out var other))
				Updates[other] = Updates[table];
		}

		/// <summary>Adds a record and stamps its table (and any other tables named).</summary>
		public void Add(string table, JObject item, params string[] alsoStamp)
		{
			if (table.Equals("Licences", StringComparison.OrdinalIgnoreCase) && (string)item["Description"] == AnywhereLicence)
			{
				Console.WriteLine("NorletraCore stand-in: refused to hold a \"" + AnywhereLicence + "\" licence");
				return;
			}
			Table(table).Add(new Row { Data = item, Updated = DateTime.Now });
			Stamp(table);
			foreach (var other in alsoStamp)
				Stamp(other);
		}

		/// <summary>Adds the record, or replaces the one whose field (a path) holds the same value.</summary>
		public void Put(string table, string field, JObject item)
		{
			var old = Find(table, field, (string)item.SelectToken(field));
			if (old != null)
				Table(table).Remove(old);
			Add(table, item);
		}

		public Row Find(string table, string field, string id) =>
			Table(table).FirstOrDefault(r => string.Equals((string)r.Data.SelectToken(field), id, StringComparison.OrdinalIgnoreCase));

		/// <summary>The record whose field equals id, or a 500 naming what was asked for.</summary>
		public Row Get(string table, string field, string id) =>
			Find(table, field, id) ?? throw new StandInException($"No record in {table} with {field} '{id}'");

		public IEnumerable<JObject> Where(string table, string field, string id) =>
			All(table).Where(o => string.Equals((string)o.SelectToken(field), id, StringComparison.OrdinalIgnoreCase));

		/// <summary>A date path segment (yyyy-MM-dd, with or without a time of day).</summary>
		public static DateTime ParseDate(string text)
		{
			if (DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, out var date) ||
				DateTime.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces, out date))
				return date;
			throw new StandInException($"'{text}' is not a date");
		}

		/// <summary>The last moment of the segment's day, for routes that take whole days.</summary>
		public static DateTime DayEnd(string text) => ParseDate(text).Date.AddDays(1).AddTicks(-1);

		public static DateTime DayStart(string text) => ParseDate(text).Date;

		/// <summary>A record's date field as local time, or null when it has none.</summary>
		public static DateTime? DateOf(JObject item, string path)
		{
			var token = item.SelectToken(path);
			if (token == null || token.Type == JTokenType.Null || (string)token == "")
				return null;
			var date = token.Type == JTokenType.Date ? token.Value<DateTime>() : ParseDate((string)token);
			return date.Kind == DateTimeKind.Utc ? date.ToLocalTime() : date;
		}

		public static bool InRange(DateTime? date, DateTime from, DateTime to) => date.HasValue && date.Value >= from && date.Value <= to;

		public static bool Flag(JObject item, string field) => item[field] != null && item[field].Type == JTokenType.Boolean && (bool)item[field];

		/// <summary>A copy of the record without its image fields, for routes asked for no images.</summary>
		public static JObject WithoutImages(JObject item)
		{
			var copy = (JObject)item.DeepClone();
			foreach (var property in copy.Properties().Where(p => p.Name.IndexOf("Image", StringComparison.OrdinalIgnoreCase) >= 0).ToList())
				property.Remove();
			return copy;
		}
	}
}
