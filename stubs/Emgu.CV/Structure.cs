// Stands in for Emgu CV's Emgu.CV.Structure: the point, criteria and colour types the project uses.
namespace Emgu.CV.Structure
{
    public struct MCvPoint3D32f
    {
        public float x, y, z;
        public MCvPoint3D32f(float x, float y, float z) { this.x = x; this.y = y; this.z = z; }
    }

    public struct MCvTermCriteria
    {
        public int max_iter;
        public double epsilon;
        public MCvTermCriteria(int maxIteration, double eps) { max_iter = maxIteration; epsilon = eps; }
    }

    public struct Bgr
    {
        public double Blue, Green, Red;
        public Bgr(double blue, double green, double red) { Blue = blue; Green = green; Red = red; }
    }

    public struct Rgb { }

    public struct Gray { }
}
