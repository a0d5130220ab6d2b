/*
 * Declares a read-only contract that exposes five double arrays and three double values, each
 * through a getter only.
 */
namespace ixvadex.CYTERIA_KKC
{
	public interface IShapeData
	{
		double[] Arr1 
		{
			get;
		}
		double[] Arr2
		{
			get;
		}
		double[] Arr3
		{
			get;
		}
		double[] Arr4
		{
			get;
		}
		double[] Arr5
		{
			get;
		}
		double H
		{
			get;
		}
		double Bt
		{
			get;
		}
		double L
		{
			get;
		}
	}
}
