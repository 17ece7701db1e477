namespace Free.Sharp3D.Math.Core
{
    /// <summary>
    /// A complex number of doubles; zero by default.
    /// </summary>
    public struct ComplexD
    {
        public double Real;
        public double Imaginary;

        public ComplexD(double real, double imaginary)
        {
            Real = real;
            Imaginary = imaginary;
        }

        /// <summary>
        /// The complex conjugate: the same real part, the imaginary part negated.
        /// </summary>
        public ComplexD Conjugate
        {
            get { return new ComplexD(Real, -Imaginary); }
        }

        public static ComplexD operator +(ComplexD a, ComplexD b)
        {
            return new ComplexD(a.Real + b.Real, a.Imaginary + b.Imaginary);
        }

        public static ComplexD operator *(ComplexD a, ComplexD b)
        {
            return new ComplexD(a.Real * b.Real - a.Imaginary * b.Imaginary,
                                a.Real * b.Imaginary + a.Imaginary * b.Real);
        }
    }
}
