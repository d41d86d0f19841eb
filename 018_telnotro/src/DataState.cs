/*
 * Holds one data size value, which is zero after construction.
 */
namespace telnotro
{
public class DataState
{
public int datasize;


public DataState() {
	this.datasize = 0;
	}
}
}
