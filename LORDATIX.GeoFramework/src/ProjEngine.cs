/*
 * Wraps the native PROJ library to transform X/Y coordinates between spatial reference systems
 * described by SpatialReferenceSystem objects. Every public ConvertArray and ConvertScalar
 * overload funnels into one of two core methods. Each core method skips work when source and
 * target match (ignoring unit); otherwise it fetches a transform from CreateGetTransform and runs
 * proj_trans_generic in place on the caller's doubles. Transforms are built once per source/target
 * pair and kept in a static cache beside a static context, so every ProjEngine instance shares
 * them until Dispose destroys them. Constructing an engine only sets the data search path; the
 * conversion methods are static.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.InteropServices;
using System.IO;


namespace LORDATIX.GeoFramework
{
  public sealed class ProjEngine : IDisposable
  {
    [DllImport("proj.dll", CallingConvention = CallingConvention.Cdecl)]
    private static extern void proj_context_destroy(IntPtr aiContext);

    [DllImport("proj.dll", ExactSpelling = true, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Ansi, BestFitMapping = false, ThrowOnUnmappableChar = true)]
    private static extern void proj_context_set_search_paths(IntPtr ctx, int count_paths, [MarshalAs(UnmanagedType.LPUTF8Str), In] ref string paths);

    [DllImport("proj.dll", CallingConvention = CallingConvention.Cdecl)]
    private static extern void proj_cleanup();

    [DllImport("proj.dll", CallingConvention = CallingConvention.Cdecl)]
    private static extern void proj_destroy(IntPtr P);

    [DllImport("proj.dll", CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Ansi, BestFitMapping = false, ThrowOnUnmappableChar = true)]
    private static extern IntPtr proj_create_crs_to_crs(IntPtr ctx, string source_crs, string target_crs, IntPtr area);

    [DllImport("proj.dll", CallingConvention = CallingConvention.Cdecl)]
    private static extern IntPtr proj_normalize_for_visualization(IntPtr ctx, IntPtr obj);

    /// <summary>
    /// Strides are in bytes, and ref x/y pass the address of the first value, so PROJ reads and
    /// overwrites nx values from there; the return value is how many points it transformed.
    /// </summary>
    [DllImport("proj.dll", CallingConvention = CallingConvention.Cdecl)]
    private static extern uint proj_trans_generic(IntPtr P,
      PJ_Direction direction,
      ref double x, uint sx, uint nx,
      ref double y, uint sy, uint ny,
      double[] z, uint sz, uint nz,
      double[] t, uint st, uint nt);

    private enum PJ_Direction
    {
      Inverse = -1,
      Identity = 0,
      Forward = 1
    }

    private const string ProjDLL = "proj.dll";

    private bool disposedValue;


    /// <summary>
    /// Runs once per process; Context stays IntPtr.Zero, which PROJ takes as its default context,
    /// so every call below shares that single context.
    /// </summary>
    static ProjEngine()
    {
      EmptyArray = Array.Empty<double>();

      TransformCache = new Dictionary<string, IntPtr>();
    }

    public ProjEngine()
    {
      // The data search path defaults to the folder that contains this assembly.
      InitializePaths(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));
    }

    public ProjEngine(string path)
    {
      InitializePaths(path);
    }

    /// <summary>
    /// With abUseAssemblyFolder the data files (proj.db) are looked for in the assembly's folder
    /// when it holds them; otherwise the native library keeps its own search path (on Linux the
    /// system's PROJ data folder).
    /// </summary>
    public ProjEngine(bool abUseAssemblyFolder)
    {
      var lsFolder = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
      // When the flag is false or proj.db is absent, no search path is set, so whatever path the
      // shared context already had, or the library default, stays in effect.
      if (abUseAssemblyFolder && File.Exists(Path.Combine(lsFolder, "proj.db")))
      {
        InitializePaths(lsFolder);
      }
    }

    private static void InitializePaths(string path)
    {
      // A count of 1 with ref path hands PROJ a pointer to one UTF-8 string, a one-element path
      // list; because Context is static, the path applies to every instance.
      proj_context_set_search_paths(Context, 1, ref path);
    }

    public void Dispose()
    {
      Dispose(true);
      GC.SuppressFinalize(this);
    }

    /// <summary>
    /// The disposing flag is not consulted, so native handles are released on either path. Because
    /// the cache and context are static, disposing one instance removes the transforms all
    /// instances use, and the next conversion finds the cache empty and calls
    /// proj_create_crs_to_crs again.
    /// </summary>
    private void Dispose(bool disposing)
    {
      if (!disposedValue)
      {
        if (TransformCache != null)
        {
          foreach (var lvPair in TransformCache)
          {
            // Each cached handle is the normalized transform the cache owns, so it is destroyed
            // here once before the dictionary is cleared.
            proj_destroy(lvPair.Value);
          }

          TransformCache.Clear();

          if (Context != IntPtr.Zero)
          {
            proj_context_destroy(Context);
            Context = IntPtr.Zero;
          }

          // Releases library-wide resources after every transform and the context have been
          // destroyed.
          proj_cleanup();
        }

        disposedValue = true;
      }
    }


    private static IntPtr Context { get; set; }

    private static Dictionary<string, IntPtr> TransformCache { get; }

    /// <summary>
    /// Returns a transform handle owned by the cache, so callers must not destroy it. It returns
    /// IntPtr.Zero when either system is null or PROJ cannot build one; failures are not cached, so
    /// a failing pair is tried again on every call.
    /// </summary>
    private static IntPtr CreateGetTransform(SpatialReferenceSystem aoSourceProjection, SpatialReferenceSystem aoTargetProjection)
    {
      IntPtr Result = IntPtr.Zero;
      IntPtr Transform = IntPtr.Zero;

      if ((aoSourceProjection != null) && (aoTargetProjection != null))
      {
        // Authority code format "EPSG:4326"
        var loSourceCRS = CrsText(aoSourceProjection);
        // Authority code format "EPSG:32633"
        var loTargetCRS = CrsText(aoTargetProjection);

        // For example "EPSG:4326" and "EPSG:32633" give the key "EPSG:4326-EPSG:32633"; direction
        // matters, so the reverse pair gets its own entry.
        var lsKey = loSourceCRS + "-" + loTargetCRS;

        // Check cache, if exists return cached transform
        if (TransformCache.TryGetValue(lsKey, out Result) == false)
        {
          // On a cache hit Transform stays IntPtr.Zero, so the block below is skipped and the
          // cached Result is returned as it is.
          Transform = proj_create_crs_to_crs(Context, loSourceCRS, loTargetCRS, IntPtr.Zero);
        }

        if (Transform != IntPtr.Zero)
        {
          // Use traditional GIS axis order (x = longitude/easting, y = latitude/northing).
          Result = proj_normalize_for_visualization(Context, Transform);
          // Only the normalized object, a separate handle, goes into the cache; the raw transform
          // is destroyed straight after.
          TransformCache.Add(lsKey, Result);
          proj_destroy(Transform);
        }
      }

      return Result;
    }

    /// <summary>
    /// "AUTHORITY:ID" for a system known by ID; a system given by its parameters (no ID) hands
    /// those on as they are (a PROJ string or WKT).
    /// </summary>
    private static string CrsText(SpatialReferenceSystem aoSRS)
    {
      // For example, Authority "EPSG" with ID 32633 gives "EPSG:32633", while ID 0 with Parameters
      // "+proj=longlat +datum=WGS84" passes that string through; ID 0 with empty Parameters still
      // yields "EPSG:0".
      return aoSRS.WellKnownID == 0 && aoSRS.Parameters.Length > 0 ? aoSRS.Parameters : $"{aoSRS.Authority}:{aoSRS.WellKnownID}";
    }

    public static ArrayResult ConvertArray(double[] afX, //  In/Out array of X
                                           double[] afY, //  In/Out array of Y
                                           SpatialReferenceSystem aoSourceSRS,
                                           SpatialReferenceSystem aoTargetSRS)
    {
      // Uses the full length of afX, so afY must be at least as long.
      return ConvertArray(afX, afY, afX.Length, aoSourceSRS, aoTargetSRS);
    }

    public static ArrayResult ConvertArray(double[] afX, //  In/Out array of X
                                           double[] afY, //  In/Out array of Y
                                           int aiLength,
                                           SpatialReferenceSystem aoSourceSRS,
                                           SpatialReferenceSystem aoTargetSRS)
    {

      // Works on copies: the first aiLength values of each input go into the result's arrays,
      // which are then converted in place. Array.Copy throws if aiLength exceeds either input.
      // SpatialReference is set only on success.
      var loResult = new ArrayResult(aiLength);

      Array.Copy(afX, loResult.X, aiLength);
      Array.Copy(afY, loResult.Y, aiLength);

      if (ConvertArray(aoSourceSRS, aoTargetSRS, loResult.X, loResult.Y, aiLength))
      {
        loResult.Result = eConversionResult.Success;
        loResult.SpatialReference = aoTargetSRS;
      }
      else
      {
        loResult.Result = eConversionResult.Failed;
      }

      return loResult;
    }

    /// <summary>
    ///  This is an **In Place** transformation of afX and afY
    /// </summary>
    /// <param name="aoSourceSRS"></param>
    /// <param name="aoTargetSRS"></param>
    /// <param name="afX">  In/Out array of X </param>
    /// <param name="afY">  In/Out array of Y </param>
    /// <returns>Returns true if successful.</returns>
    public static bool ConvertArray(SpatialReferenceSystem aoSourceSRS,
                                    SpatialReferenceSystem aoTargetSRS,
                                    double[] afX, //  In/Out array of X
                                    double[] afY)
    {
      // Converts every element of afX, starting at index 0.
      return ConvertArray(aoSourceSRS, aoTargetSRS, 0, afX, afY, afX.Length);
    }

    public static bool ConvertArray(SpatialReferenceSystem aoSourceSRS,
                                    SpatialReferenceSystem aoTargetSRS,
                                    double[] afX, //  In/Out array of X
                                    double[] afY,
                                    int aiNumPoints)
    {
      return ConvertArray(aoSourceSRS, aoTargetSRS, 0, afX, afY, aiNumPoints);
    }

    /// <summary>
    ///  This is an **In Place** transformation of afX and afY
    /// </summary>
    /// <param name="aoSourceSRS"></param>
    /// <param name="aoTargetSRS"></param>
    /// <param name="aStartIndex"></param>
    /// <param name="aStopIndex"></param>
    /// <param name="afX">  In/Out array of X </param>
    /// <param name="afY">  In/Out array of Y </param>
    /// <returns>Returns true if successful.</returns>
    public static bool ConvertArray(SpatialReferenceSystem aoSourceSRS, SpatialReferenceSystem aoTargetSRS, int aStartIndex, int aStopIndex, double[] afX, double[] afY)
    {
      // The stop index is inclusive: start 2, stop 5 gives 1 + 5 - 2 = 4 points, indices 2 to 5.
      var liCount = 1 + aStopIndex - aStartIndex;

      return ConvertArray(aoSourceSRS, aoTargetSRS, aStartIndex, afX, afY, liCount);
    }

    /// <summary>
    ///  This is an **In Place** transformation of afX and afY
    /// </summary>
    /// <param name="aoSourceSRS"></param>
    /// <param name="aoTargetSRS"></param>
    /// <param name="aStartIndex"></param>
    /// <param name="afX">  In/Out array of X </param>
    /// <param name="afY">  In/Out array of Y </param>
    /// <param name="aNumPoints"></param>
    /// <returns>Returns true if successful.</returns>
    public static bool ConvertArray(SpatialReferenceSystem aoSourceSRS,
                                    SpatialReferenceSystem aoTargetSRS,
                                    int aStartIndex,
                                    double[] afX, //  In/Out array of X
                                    double[] afY,
                                    int aNumPoints)
    {
      IntPtr ProjTransform;
      uint liResult;
      uint liNumPoints = 0U;

      // Convert.ToUInt32 throws OverflowException for a negative count, before any other check.
      liNumPoints = Convert.ToUInt32(aNumPoints);

      // With zero points, liResult and liNumPoints are both 0, so the call reports success without
      // doing anything. With a nonzero count, a null system or an empty array reports false.
      if ((aoSourceSRS != null) && (aoTargetSRS != null) &&
          (liNumPoints != 0U) && (afX.Length > 0) && (afY.Length > 0))
      {
        // Units are ignored here, so the same ID or parameters with different units counts as no
        // transformation and the values are left unchanged.
        if (aoSourceSRS.Matches(aoTargetSRS, false))
        {
          // No transformation necessary
          liResult = liNumPoints;
        }
        else
        {
          ProjTransform = CreateGetTransform(aoSourceSRS, aoTargetSRS);

          if (ProjTransform != IntPtr.Zero)
          {
            // A stride of 8 is the byte size of a double, so consecutive elements are read,
            // starting at the address of afX[aStartIndex]; both arrays must hold aStartIndex +
            // count values. Z and T are empty with count 0, so only 2D coordinates are
            // transformed.
            liResult = proj_trans_generic(ProjTransform, PJ_Direction.Forward,
                                         ref afX[aStartIndex], 8, liNumPoints,
                                         ref afY[aStartIndex], 8, liNumPoints,
                                         EmptyArray, 0, 0, EmptyArray, 0, 0);
          }
          else
          {
            liResult = 0U;
          }
        }
      }
      else
      {
        liResult = 0U;
      }

      // Success only when PROJ reports every requested point transformed; for example, 4 requested
      // and 3 done returns false.
      return liResult == liNumPoints;
    }

    private static double[] EmptyArray { get; }

    public static bool ConvertScalar(SpatialReferenceSystem aoSourceSRS,
                                     SpatialReferenceSystem aoTargetSRS,
                                     ref double afX,
                                     ref double afY)
    {
      IntPtr ProjTransform;
      uint liResult = 0U;

      if ((aoSourceSRS != null) && (aoTargetSRS != null))
      {
        if (aoSourceSRS.Matches(aoTargetSRS, false))
        {
          // No transformation necessary
          liResult = 1;
        }
        else
        {
          ProjTransform = CreateGetTransform(aoSourceSRS, aoTargetSRS);

          if (ProjTransform != IntPtr.Zero)
          {
            // Converts the caller's two variables in place through their addresses, as a one-point
            // array with stride 8.
            liResult = proj_trans_generic(ProjTransform, PJ_Direction.Forward,
                                         ref afX, 8, 1,
                                         ref afY, 8, 1,
                                         EmptyArray, 0, 0, EmptyArray, 0, 0);
          }

          // A count other than 1 counts as failure, which includes the case where no transform
          // could be built and liResult is still 0. A coordinate of positive infinity also counts
          // as failure.
          if ((liResult != 1) ||
              (afX == Double.PositiveInfinity) || (afY == Double.PositiveInfinity))
          {
            liResult = 0;
          }
        }
      }

      return liResult == 1;
    }

    /// <summary>
    /// This does a hard transformation from one projection to another - there is NO error checking, i.e. Zones and Hemispheres ARE NOT applied
    /// </summary>
    /// <param name="aoSourceProjection"></param>
    /// <param name="aoTargetProjection"></param>
    /// <param name="afX"></param>
    /// <param name="afY"></param>
    /// <returns>Returns the result of the conversion</returns>
    public static ScalarResult ConvertScalar(double afX,
                                             double afY,
                                             SpatialReferenceSystem aoSourceProjection,
                                             SpatialReferenceSystem aoTargetProjection)
    {
      ScalarResult loResult;

      loResult = new ScalarResult
      {
        X = afX,
        Y = afY
      };

      // X and Y are fields of a local struct, so they can be passed by ref and converted directly
      // inside loResult.
      if (ConvertScalar(aoSourceProjection, aoTargetProjection, ref loResult.X, ref loResult.Y))
      {
        loResult.Result = eConversionResult.Success;
        loResult.SpatialReference = aoTargetProjection;
      }
      else
      {
        // Zeroing X and Y keeps the input values from being read as a result; Exception is left
        // unset.
        loResult.Result = eConversionResult.Failed;
        loResult.X = 0.0;
        loResult.Y = 0.0;
      }

      return loResult;
    }
  }

  /// <summary>
  /// Carries one converted point; a default instance has Result Failed because that member is zero.
  /// </summary>
  public struct ScalarResult
  {
    public eConversionResult Result { get; set; }

    /// <summary>
    /// X and Y are fields rather than properties because ConvertScalar passes them by ref, which
    /// needs a variable.
    /// </summary>
    public double X;

    public double Y;

    public Exception Exception { get; set; }

    public SpatialReferenceSystem SpatialReference { get; set; }
  }

  /// <summary>
  /// Immutable description of a coordinate reference system, identified by Authority plus either
  /// WellKnownID or a Parameters string, with a unit and display name attached. Equality goes
  /// through Matches with units compared, while ordering uses FriendlyShortName alone.
  /// </summary>
  public class SpatialReferenceSystem : IComparable, IComparable<SpatialReferenceSystem>, IEquatable<SpatialReferenceSystem>
  {
    public string Authority { get; } = String.Empty;

    public int WellKnownID { get; }

    public string Parameters { get; } = String.Empty;

    public string FriendlyShortName { get; } = String.Empty;

    /// <summary>
    /// Unit stays URadian unless a constructor sets it.
    /// </summary>
    public LORDATIX.Units.eUnit Unit { get; } = LORDATIX.Units.eUnit.URadian;

    public bool IsGeographic { get; }

    public SpatialReferenceSystem(string aAuthority, int aWellKnownID)
    {
      this.Authority = aAuthority;
      this.WellKnownID = aWellKnownID;
    }

    internal SpatialReferenceSystem(string aAuthority, int aWellKnownID, string aFriendlyShortName)
    {
      this.Authority = aAuthority;
      this.WellKnownID = aWellKnownID;
      this.FriendlyShortName = aFriendlyShortName;
    }

    internal SpatialReferenceSystem(string aAuthority, int aWellKnownID, string aFriendlyShortName, LORDATIX.Units.eUnit aiUnit, bool abIsGeographic)
    {
      this.Authority = aAuthority;
      this.WellKnownID = aWellKnownID;
      this.FriendlyShortName = aFriendlyShortName;
      this.Unit = aiUnit;
      this.IsGeographic = abIsGeographic;
    }

    public SpatialReferenceSystem(string aAuthority, string aParameters)
    {
      this.Authority = aAuthority;
      this.Parameters = aParameters;
    }

    internal SpatialReferenceSystem(string aAuthority, string aParameters, string aFriendlyShortName)
    {
      this.Authority = aAuthority;
      this.Parameters = aParameters;
      this.FriendlyShortName = aFriendlyShortName;
    }

    /// <summary>
    /// Copies the system with a different unit; the copy is then unequal under Equals, yet
    /// Matches(other, false) still holds, so ProjEngine performs no transformation between the two.
    /// </summary>
    public SpatialReferenceSystem(SpatialReferenceSystem aoSRS, LORDATIX.Units.eUnit aiUnit)
    {
      if (aoSRS == null) { throw new ArgumentNullException(nameof(aoSRS)); }
      this.Authority = aoSRS.Authority;
      this.Parameters = aoSRS.Parameters;
      this.WellKnownID = aoSRS.WellKnownID;
      this.FriendlyShortName = aoSRS.FriendlyShortName;
      this.Unit = aiUnit;
      this.IsGeographic = aoSRS.IsGeographic;
    }
    public override string ToString()
    {
      return this.FriendlyShortName;
    }

    /// <summary>
    /// Orders by display name ignoring case, independent of Equals: two systems named alike but
    /// with different IDs compare as 0 while not being equal.
    /// </summary>
    public int CompareTo(SpatialReferenceSystem other)
    {
      return String.Compare(FriendlyShortName, other.FriendlyShortName, StringComparison.OrdinalIgnoreCase);
    }

    public bool Equals(SpatialReferenceSystem other)
    {
      return Matches(other, true);
    }

    public override bool Equals(object obj)
    {
      return Equals(obj as SpatialReferenceSystem);
    }

    /// <summary>
    /// Authority must match ignoring case. Then a nonzero WellKnownID must equal the other's;
    /// failing an ID, non-empty Parameters must equal the other's ignoring case; with neither, the
    /// result is false. For example, EPSG 4326 against EPSG 4326 in another unit matches when
    /// abCompareUnit is false, but not when it is true.
    /// </summary>
    public bool Matches(SpatialReferenceSystem other, bool abCompareUnit)
    {
      bool lbResult = false;

      if (other == null)
      {
        return false;
      }

      if (String.Equals(Authority, other.Authority, StringComparison.OrdinalIgnoreCase))
      {
        if (WellKnownID != 0)
        {
          // Preferably by ID
          lbResult = WellKnownID == other.WellKnownID;
        }
        else if (Parameters.Length > 0)
        {
          // Then Parameters
          lbResult = String.Equals(Parameters, other.Parameters, StringComparison.OrdinalIgnoreCase);
        }
      }

      if (lbResult && abCompareUnit)
      {
        // But the unit must also match
        lbResult = Unit == other.Unit;
      }

      return lbResult;
    }

    /// <summary>
    /// An argument that is not a SpatialReferenceSystem throws InvalidCastException from the cast.
    /// </summary>
    public int CompareTo(object obj)
    {
      return String.Compare(this.FriendlyShortName, ((SpatialReferenceSystem)obj).FriendlyShortName, StringComparison.OrdinalIgnoreCase);
    }
  }
}
