/*
 * Declares enums for four grid directions and four-bit masks, where each mask name spells its
 * value in binary.
 */
namespace GH_Util.MetaBall
{
	public enum GH_Direction
	{
		invalid = 0,
		left = 1,
		right = 2,
		down = 3,
		up = 4
	}

	public enum GH_Mask
	{
		_0000 = 0x0,
		_0001 = 0x1,
		_0010 = 0x2,
		_0011 = 0x3,
		_0100 = 0x4,
		_0101 = 0x5,
		_0110 = 0x6,
		_0111 = 0x7,
		_1000 = 0x8,
		_1001 = 0x9,
		_1010 = 0xA,
		_1011 = 0xB,
		_1100 = 0xC,
		_1101 = 0xD,
		_1110 = 0xE,
		_1111 = 0xF,
  
	}
}
