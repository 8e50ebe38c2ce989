using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Runtime.InteropServices;
using LORDATIX.Units;

namespace LORDATIX.GeoFramework
{
  /// <summary>Reads coordinate reference systems (names, axis units) from the PROJ database.</summary>
  internal static class ProjDatabase
  {
    [DllImport("proj.dll", CallingConvention = CallingConvention.Cdecl)]
    private static extern IntPtr proj_get_crs_info_list_from_database(IntPtr ctx, string auth_name, IntPtr parameters, out int out_result_count);

    [DllImport("proj.dll", CallingConvention = CallingConvention.Cdecl)]
    private static extern void proj_crs_info_list_destroy(IntPtr list);

    [DllImport("proj.dll", CallingConvention = CallingConvention.Cdecl)]
    private static extern IntPtr proj_create(IntPtr ctx, string definition);

    [DllImport("proj.dll", CallingConvention = CallingConvention.Cdecl)]
    private static extern void proj_destroy(IntPtr P);

    [DllImport("proj.dll", CallingConvention = CallingConvention.Cdecl)]
    private static extern IntPtr proj_get_name(IntPtr P);

    [DllImport("proj.dll", CallingConvention = CallingConvention.Cdecl)]
    private static extern IntPtr proj_crs_get_coordinate_system(IntPtr ctx, IntPtr crs);

    [DllImport("proj.dll", CallingConvention = CallingConvention.Cdecl)]
    private static extern int proj_cs_get_axis_info(IntPtr ctx, IntPtr cs, int index, IntPtr out_name, IntPtr out_abbrev, IntPtr out_direction,
      out double out_unit_conv_factor, out IntPtr out_unit_name, IntPtr out_unit_auth_name, IntPtr out_unit_code);

    /// <summary>(authority, code, name) of every CRS the database holds for the authority that is not deprecated.</summary>
    internal static List<Tuple<string, int, string>> List(string asAuthority)
    {
      var loResult = new List<Tuple<string, int, string>>();
      try
      {
        IntPtr lpList = proj_get_crs_info_list_from_database(IntPtr.Zero, asAuthority, IntPtr.Zero, out int liCount);
        if (lpList == IntPtr.Zero) return loResult;
        for (int i = 0; i < liCount; i++)
        {
          // PROJ_CRS_INFO: auth_name, code, name (char*), type, deprecated (int) ...
          IntPtr lpInfo = Marshal.ReadIntPtr(lpList, i * IntPtr.Size);
          int liDeprecated = Marshal.ReadInt32(lpInfo, 3 * IntPtr.Size + 4);
          if (liDeprecated == 0 && int.TryParse(Marshal.PtrToStringAnsi(Marshal.ReadIntPtr(lpInfo, IntPtr.Size)), out int liCode))
          {
            loResult.Add(Tuple.Create(Marshal.PtrToStringAnsi(Marshal.ReadIntPtr(lpInfo, 0)), liCode, Marshal.PtrToStringAnsi(Marshal.ReadIntPtr(lpInfo, 2 * IntPtr.Size))));
          }
        }
        proj_crs_info_list_destroy(lpList);
      }
      catch (DllNotFoundException) { }
      catch (EntryPointNotFoundException) { }
      return loResult;
    }

    /// <summary>Name and unit of the first axis of a CRS; False when PROJ does not know it.</summary>
    internal static bool Describe(string asDefinition, out string asName, out eUnit aiUnit, out bool abGeographic)
    {
      asName = null;
      aiUnit = eUnit.Meters;
      abGeographic = false;
      try
      {
        IntPtr lpCrs = proj_create(IntPtr.Zero, asDefinition);
        if (lpCrs == IntPtr.Zero) return false;
        asName = Marshal.PtrToStringAnsi(proj_get_name(lpCrs));
        IntPtr lpCs = proj_crs_get_coordinate_system(IntPtr.Zero, lpCrs);
        if (lpCs != IntPtr.Zero)
        {
          if (proj_cs_get_axis_info(IntPtr.Zero, lpCs, 0, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, out double lfFactor, out IntPtr lpUnit, IntPtr.Zero, IntPtr.Zero) != 0)
          {
            string lsUnit = Marshal.PtrToStringAnsi(lpUnit) ?? string.Empty;
            if (lsUnit.IndexOf("degree", StringComparison.OrdinalIgnoreCase) >= 0) { aiUnit = eUnit.PlaneAngleDegrees; abGeographic = true; }
            else if (System.Math.Abs(lfFactor - 0.3048) < 1e-9) aiUnit = eUnit.Feet;
            else if (System.Math.Abs(lfFactor - 0.3048006096012192) < 1e-9) aiUnit = eUnit.USFeet;
          }
          proj_destroy(lpCs);
        }
        proj_destroy(lpCrs);
        return true;
      }
      catch (DllNotFoundException) { return false; }
      catch (EntryPointNotFoundException) { return false; }
    }
  }

  /// <summary>
  /// The coordinate systems the program offers: lat/long, Web Mercator and the metric zone systems
  /// (UTM, US State Plane, Minnesota counties, Oregon CRS, Australian MGA), named as PROJ names them.
  /// </summary>
  public static class KnownSpatialReferences
  {
    private static readonly object moLock = new object();
    private static Dictionary<string, List<Tuple<string, int, string>>> moDatabase = new Dictionary<string, List<Tuple<string, int, string>>>();
    private static ReadOnlyCollection<SpatialReferenceSystem> moUTM, moStatePlane, moMinnesota, moOregon, moAustralia;

    /// <summary>Geographic latitude/longitude in degrees (EPSG:4326).</summary>
    public static SpatialReferenceSystem GRS80 { get; } = new SpatialReferenceSystem("EPSG", 4326, "Latitude/Longitude (GRS80)", eUnit.PlaneAngleDegrees, true);

    /// <summary>Web Mercator in meters (EPSG:3857).</summary>
    public static SpatialReferenceSystem WebMercator { get; } = new SpatialReferenceSystem("EPSG", 3857, "Web Mercator", eUnit.Meters, false);

    public static ReadOnlyCollection<SpatialReferenceSystem> UTMZones =>
      Load(ref moUTM, "EPSG", loItem => loItem.Item3.StartsWith("WGS 84 / UTM zone ", StringComparison.Ordinal) && loItem.Item2 > 32600 && loItem.Item2 <= 32760, eUnit.Meters);

    public static ReadOnlyCollection<SpatialReferenceSystem> StatePlaneZones =>
      Load(ref moStatePlane, "EPSG", loItem => loItem.Item2 >= 26929 && loItem.Item2 <= 26998 && loItem.Item3.StartsWith("NAD83 / ", StringComparison.Ordinal), eUnit.Meters);

    public static ReadOnlyCollection<SpatialReferenceSystem> MinnesotaZones =>
      Load(ref moMinnesota, "ESRI", loItem => loItem.Item3.StartsWith("NAD_1983_HARN_Adj_MN_", StringComparison.Ordinal) && loItem.Item3.EndsWith("_Meters", StringComparison.Ordinal), eUnit.Meters);

    /// <summary>The Oregon zones are kept in their own defined unit (they are metric).</summary>
    public static ReadOnlyCollection<SpatialReferenceSystem> OregonZones =>
      Load(ref moOregon, "EPSG", loItem => loItem.Item3.StartsWith("NAD83(2011) / Oregon ", StringComparison.Ordinal) && loItem.Item3.EndsWith(" (m)", StringComparison.Ordinal), eUnit.OregonDefinedUnit);

    public static ReadOnlyCollection<SpatialReferenceSystem> AustraliaZones =>
      Load(ref moAustralia, "EPSG", loItem => loItem.Item3.StartsWith("GDA2020 / MGA zone ", StringComparison.Ordinal) || loItem.Item3.StartsWith("GDA94 / MGA zone ", StringComparison.Ordinal), eUnit.Meters);

    private static ReadOnlyCollection<SpatialReferenceSystem> Load(ref ReadOnlyCollection<SpatialReferenceSystem> aoList, string asAuthority,
      Func<Tuple<string, int, string>, bool> aoFilter, eUnit aiUnit)
    {
      lock (moLock)
      {
        if (aoList == null)
        {
          if (!moDatabase.TryGetValue(asAuthority, out var loAll)) moDatabase[asAuthority] = loAll = ProjDatabase.List(asAuthority);
          aoList = new ReadOnlyCollection<SpatialReferenceSystem>(loAll.Where(aoFilter).OrderBy(loItem => loItem.Item2)
            .Select(loItem => new SpatialReferenceSystem(loItem.Item1, loItem.Item2, loItem.Item3, aiUnit, false)).ToList());
        }
        return aoList;
      }
    }

    private static IEnumerable<SpatialReferenceSystem> All()
    {
      return new[] { GRS80, WebMercator }.Concat(UTMZones).Concat(StatePlaneZones).Concat(MinnesotaZones).Concat(OregonZones).Concat(AustraliaZones);
    }

    /// <summary>The system with this authority and ID: a listed one, else as PROJ describes it; Nothing when unknown.</summary>
    public static SpatialReferenceSystem Find(string asAuthority, int aiID)
    {
      var loProbe = new SpatialReferenceSystem(asAuthority, aiID);
      SpatialReferenceSystem loFound = All().FirstOrDefault(loItem => loItem.Matches(loProbe, false));
      if (loFound != null) return loFound;
      if (!ProjDatabase.Describe($"{asAuthority}:{aiID}", out string lsName, out eUnit liUnit, out bool lbGeographic)) return null;
      return new SpatialReferenceSystem(asAuthority, aiID, lsName, liUnit, lbGeographic);
    }

    /// <summary>The system given by its parameters (a PROJ string or WKT); Nothing when PROJ cannot read them.</summary>
    public static SpatialReferenceSystem Find(string asAuthority, string asParameters)
    {
      if (string.IsNullOrEmpty(asParameters)) return null;
      if (int.TryParse(asParameters, out int liID)) return Find(asAuthority, liID);
      if (!ProjDatabase.Describe(asParameters, out string lsName, out _, out _)) return null;
      return new SpatialReferenceSystem(asAuthority, asParameters, lsName);
    }

    /// <summary>UTM (WGS 84) zone 1..60 in the hemisphere; Nothing for another zone or no hemisphere.</summary>
    public static SpatialReferenceSystem FromUTMZoneID(int aiZone, eHemisphere aiHemisphere)
    {
      if (aiZone < 1 || aiZone > 60 || aiHemisphere == eHemisphere.Undefined) return null;
      int liID = (aiHemisphere == eHemisphere.North ? 32600 : 32700) + aiZone;
      return UTMZones.FirstOrDefault(loItem => loItem.WellKnownID == liID)
        ?? new SpatialReferenceSystem("EPSG", liID, $"WGS 84 / UTM zone {aiZone}{(aiHemisphere == eHemisphere.North ? "N" : "S")}", eUnit.Meters, false);
    }

    /// <summary>The State Plane zone with this EPSG code; Nothing when it is not one.</summary>
    public static SpatialReferenceSystem FromStatePlaneZoneID(int aiID) => StatePlaneZones.FirstOrDefault(loItem => loItem.WellKnownID == aiID);

    /// <summary>The Minnesota county system with this (ESRI) code; Nothing when it is not one.</summary>
    public static SpatialReferenceSystem FromMinnesotaZoneID(int aiID) => MinnesotaZones.FirstOrDefault(loItem => loItem.WellKnownID == aiID);

    /// <summary>The UTM zone system holding the position.</summary>
    public static SpatialReferenceSystem UtmZoneFromLatLong(double afLatitude, double afLongitude)
    {
      if (!GeoUtils.IsValidLatitude(afLatitude) || !GeoUtils.IsValidLongitude(afLongitude)) return null;
      return FromUTMZoneID(GeoUtils.UTMZoneFromLongitude(afLongitude), GeoUtils.HemisphereFromLatitude(afLatitude));
    }

    public static bool ContainsMatch(IEnumerable<SpatialReferenceSystem> aoList, SpatialReferenceSystem aoSRS, bool abCompareUnit)
    {
      return aoList != null && aoList.Any(loItem => loItem != null && loItem.Matches(aoSRS, abCompareUnit));
    }
  }

  /// <summary>Helpers for latitude/longitude and UTM zones.</summary>
  public static class GeoUtils
  {
    public static bool IsValidLatitude(double afLatitude) => afLatitude >= -90.0 && afLatitude <= 90.0;

    public static bool IsValidLongitude(double afLongitude) => afLongitude >= -180.0 && afLongitude <= 180.0;

    /// <summary>UTM zone (1..60) of a longitude; 0 when it is not a valid longitude.</summary>
    public static int UTMZoneFromLongitude(double afLongitude)
    {
      if (!IsValidLongitude(afLongitude)) return 0;
      return System.Math.Min(60, (int)System.Math.Floor((afLongitude + 180.0) / 6.0) + 1);
    }

    /// <summary>UTM zone of the mean of the valid longitudes; 0 when there is none.</summary>
    public static int UTMZoneFromLongitudes(double[] afLongitudes)
    {
      double[] laValid = (afLongitudes ?? Array.Empty<double>()).Where(lfValue => IsValidLongitude(lfValue) && lfValue != 0.0).ToArray();
      return laValid.Length == 0 ? 0 : UTMZoneFromLongitude(laValid.Average());
    }

    public static eHemisphere HemisphereFromLatitude(double afLatitude)
    {
      if (!IsValidLatitude(afLatitude)) return eHemisphere.Undefined;
      return afLatitude < 0.0 ? eHemisphere.South : eHemisphere.North;
    }
  }

  /// <summary>Results of converting coordinate arrays.</summary>
  public class ArrayResult
  {
    public ArrayResult() { }

    public ArrayResult(int aiLength)
    {
      this.X = new double[aiLength];
      this.Y = new double[aiLength];
    }

    public ArrayResult(double[] afX, double[] afY)
    {
      this.X = afX;
      this.Y = afY;
    }

    public double[] X { get; set; }

    public double[] Y { get; set; }

    public int Length => this.X?.Length ?? 0;

    public eConversionResult Result { get; set; }

    public Exception Exception { get; set; }

    public SpatialReferenceSystem SpatialReference { get; set; }
  }

  /// <summary>Converting coordinates between spatial reference systems (through PROJ).</summary>
  public static class Projection
  {
    /// <summary>Converted copies of the arrays (the inputs stay as they are).</summary>
    public static ArrayResult ArrayConversion(double[] afX, double[] afY, SpatialReferenceSystem aoSource, SpatialReferenceSystem aoTarget)
    {
      if (afX == null || afY == null) return new ArrayResult(0) { Result = eConversionResult.Failed, Exception = new ArgumentNullException(afX == null ? nameof(afX) : nameof(afY)) };
      return ProjEngine.ConvertArray(afX, afY, System.Math.Min(afX.Length, afY.Length), aoSource, aoTarget);
    }

    /// <summary>Converts only the first aiCount points (the arrays may be longer than the data).</summary>
    public static ArrayResult ArrayConversion(double[] afX, double[] afY, int aiCount, SpatialReferenceSystem aoSource, SpatialReferenceSystem aoTarget)
    {
      if (afX == null || afY == null) return ArrayConversion(afX, afY, aoSource, aoTarget);
      return ProjEngine.ConvertArray(afX, afY, System.Math.Min(aiCount, System.Math.Min(afX.Length, afY.Length)), aoSource, aoTarget);
    }

    public static ScalarResult ScalarConversion(double afX, double afY, SpatialReferenceSystem aoSource, SpatialReferenceSystem aoTarget)
    {
      return ProjEngine.ConvertScalar(afX, afY, aoSource, aoTarget);
    }

    /// <summary>Converts the arrays in place; True when every point converted.</summary>
    public static bool ConvertArray(SpatialReferenceSystem aoSource, SpatialReferenceSystem aoTarget, double[] afX, double[] afY)
    {
      return ProjEngine.ConvertArray(aoSource, aoTarget, afX, afY);
    }

    /// <summary>Converts points aiStart..aiStop (inclusive) in place.</summary>
    public static bool ConvertArray(SpatialReferenceSystem aoSource, SpatialReferenceSystem aoTarget, int aiStart, int aiStop, double[] afX, double[] afY)
    {
      return ProjEngine.ConvertArray(aoSource, aoTarget, aiStart, aiStop, afX, afY);
    }
  }

  /// <summary>Set-up of the projection library for the program.</summary>
  public static class ProjHelpers
  {
    /// <summary>
    /// Makes the Minnesota county systems (ESRI codes in PROJ's database) known before any file is
    /// read, so zone IDs found in files resolve to them.
    /// </summary>
    public static void AddMinnesotaCountySubstitutions()
    {
      _ = KnownSpatialReferences.MinnesotaZones;
    }
  }
}
