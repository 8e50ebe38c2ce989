/*
 * Builds report-submission bodies and turns a site's calendar date range into epoch milliseconds
 * in the site's Tzdb zone through NodaTime. The start is the first instant of the start date and
 * the stop is the last tick of the stop date, so passing one date for both covers that whole local
 * day.
 */
using System;

namespace Norrilia.Readers.Sitelink2Api {
    public class TdsReportTraitsFactory {
        private string IssuedBy { get; }

        public TdsReportTraitsFactory(string issuedBy) {
            IssuedBy = issuedBy;
        }

        public TdsReportTraits CreateTraits(string reportName, string siteId, DateTime siteStartTime, DateTime siteStopTime, string timeZone) {
            var tdsTraits = new TdsReportTraits();
            tdsTraits.IssuedBy = IssuedBy;
            tdsTraits.SiteId = siteId;
            tdsTraits.JobType = "rpt::tds_report";
            tdsTraits.parameters = new TdsReportTraitsParams();
            tdsTraits.parameters.name = reportName;

            // The id is looked up in the Tzdb provider, which throws for an id it does not know.
            var tz = NodaTime.DateTimeZoneProviders.Tzdb[timeZone];
            var startOffset = GetFirstTime(siteStartTime, tz);
            tdsTraits.parameters.StartTime = startOffset.ToUnixTimeMilliseconds();
            var stopOffset = GetLastTime(siteStopTime, tz);
            tdsTraits.parameters.StopTime = stopOffset.ToUnixTimeMilliseconds();
            // The offset is taken at the start instant only, so a +02:00 zone gives 120 even if
            // the stop falls after a DST change.
            tdsTraits.parameters.TimezoneOffsetMinutes = Convert.ToInt32(startOffset.Offset.TotalMinutes);
            return tdsTraits;
        }

        public static DateTimeOffset GetFirstTime(DateTime date, string timeZone) {
            var tz = NodaTime.DateTimeZoneProviders.Tzdb[timeZone];
            return GetFirstTime(date, tz);
        }

        public static DateTimeOffset GetFirstTime(DateTime date, NodaTime.DateTimeZone timeZone) {
            // Only the date part of the DateTime is used; its time of day and Kind play no part.
            var sDate = NodaTime.LocalDate.FromDateTime(date);
            // AtStartOfDay gives the earliest valid instant of the date, which falls later than
            // midnight where a DST gap skips midnight.
            var stop = timeZone.AtStartOfDay(sDate);
            return stop.ToDateTimeOffset();
        }

        public static DateTimeOffset GetLastTime(DateTime date, string timeZone) {
            var tz = NodaTime.DateTimeZoneProviders.Tzdb[timeZone];
            return GetLastTime(date, tz);
        }

        public static DateTimeOffset GetLastTime(DateTime date, NodaTime.DateTimeZone timeZone) {
            var sDate = NodaTime.LocalDate.FromDateTime(date);
            var stop = timeZone.AtStartOfDay(sDate.PlusDays(1));
            // Takes the start of the next calendar day and steps back one tick, so a 23- or
            // 25-hour DST day still ends at its true end.
            stop -= NodaTime.Duration.FromTicks(1);
            return stop.ToDateTimeOffset();
        }
    }
}
