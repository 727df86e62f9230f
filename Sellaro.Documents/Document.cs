/*
 * Describes one page: its elements, size, rotation, flip and cut flags; the constructor creates an
 * empty Elements list so callers can add to it at once.
 */
using System;
using System.Collections.Generic;

namespace Sellaro.Documents
{
	
	[Serializable]
	public class Document 
	{
		public List<DocumentElement> Elements { get; set; }

		public Document()
		{
			Elements = new List<DocumentElement>();
		}
		public float Height { get; set; }

		public int Orientation { get; set; }
		public float Width { get; set; }
		public float Rotation { get; set; }

		public bool VerticalFlip { get; set; }

		public bool CutAfter { get; set; }
		/// <summary>
		/// Stored as an int and cast back on read; an undefined value such as (RotationMode)5 is
		/// kept unchanged.
		/// </summary>
		private int _rotationMode;
		public RotationMode RotationMode
		{
			get { return (RotationMode)_rotationMode; }
			set { _rotationMode = (int)value; }
		}
	}

	public enum Orientation
	{
		Landscape,
		Portrait,
		ReverseLandscape
	}

    public enum RotationMode
    {
        Legacy,
        Release35
    }
}
