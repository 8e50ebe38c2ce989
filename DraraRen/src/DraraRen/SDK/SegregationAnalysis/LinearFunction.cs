namespace DraraRen.SDK.SegregationAnalysis
{
  /// <summary>
  /// A linear function that is defined by:
  /// f(x) = Delta[x] + Offset
  /// </summary>
  internal class LinearFunction
  {
    #region Fields

    private double m_Delta;
    private double m_Offset;

    #endregion
    #region Con- and Destruction

    /// <summary>
    /// Creates a new instance of a LinearFunction.
    /// </summary>
    public LinearFunction()
      :this(1, 0){} // default ctor

    /// <param name="delta">f(x) = Delta[x] + Offset</param>
    /// <param name="offset">f(x) = Delta[x] + Offset</param>
    public LinearFunction(double delta, double offset)
    {
      m_Delta = delta;
      m_Offset = offset;
    }

    #endregion
    #region Properites

    /// <summary>
    /// f(x) = Delta[x] + Offset
    /// </summary>
    public double Offset
    { 
      get { return m_Offset; }
      set { m_Offset = value; }
    }

    /// <summary>
    /// f(x) = Delta[x] + Offset
    /// </summary>
    public double Delta
    { 
      get { return m_Delta; }
      set { m_Delta = value; }
    }

    #endregion
    #region Utility Routine

    /// <summary>
    /// Initializes the function using linear regression (Least Squares).
    /// </summary>
    /// <param name="x">Set of x values.</param>
    /// <param name="y">Set of y values</param>
    public void InitFromRegression(double[] x, double[] y)
    {
      // Linear Regression through Least Squares
      
      double sumx = 0, sumy = 0;
      // x and y must be the same length; y longer is partly ignored, shorter throws.
      for (int i = 0; i < x.Length; i++)
      {
        sumx+= x[i];
        sumy+= y[i];
      }
      double meanx = sumx/x.Length;
      double meany = sumy/y.Length;
      
      double[] dx = new double[x.Length];
      double[] dy = new double[x.Length];
      double[] dxsqd = new double[x.Length];
      double[] product = new double[x.Length];
      double dxsqd_sum = 0, prod_sum = 0;
      for (int i = 0; i < x.Length; i++)
      {
        dx[i] = x[i] - meanx;
        dy[i] = y[i] - meany;
        dxsqd[i] = dx[i] * dx[i];
        product[i] = dx[i] * dy[i];
        dxsqd_sum += dxsqd[i];
        prod_sum += product[i];
      }
      
      // Slope = Σ(dx·dy) / Σ(dx²). Example: x = 0,1,2 and y = 1,3,5 give 4/2 = 2 with offset 1.
      // All x equal gives a zero denominator and NaN or infinity.
      m_Delta = prod_sum / dxsqd_sum;
      m_Offset = ( meany - (m_Delta * meanx));
    }

    /// <summary>
    /// Calculates the value of f(<paramref name="x"/>).
    /// </summary>
    /// <param name="x">x-Value.</param>
    /// <returns>f(x)-Value.</returns>
    public double F(double x)
    {
      return m_Delta * x + m_Offset;
    }

    /// <summary>
    /// Calculates the value of f(<paramref name="x"/>).
    /// </summary>
    /// <param name="x">x-Value.</param>
    /// <returns>f(x)-Value.</returns>
    public float F(float x)
    {
      return (float)(m_Delta * x + m_Offset);
    }

    #endregion

  }
}
