/*
 * Holds one blocked key combination: a key code and a modifier code. The constructor checks the
 * modifier against IsModifierCodeValid. Equality compares both codes, so lists of these keys match
 * by content.
 */
using System;

namespace Aras.Client.Controls
{
	class DisabledKey
	{
		#region Member variables
		private int m_keyCode;
		private int m_modifier;
		#endregion
		#region Properties
		internal int KeyCode { get { return m_keyCode; } }
		internal int Modifier { get { return m_modifier; } }
		#endregion
		#region Methods
		internal static bool IsModifierCodeValid(int code)
		{
			switch (code)
			{
				case NativeStructures.KeyModifier.NoModifier:
				case NativeStructures.KeyModifier.AltModifier:
				case NativeStructures.KeyModifier.ControlModifier:
				case NativeStructures.KeyModifier.ShiftModifier:
					return true;
				default:
					return false;
			}
		}
		#endregion
		#region Constructors
		/// <summary>
		/// Throws before the modifier is stored, so every instance holds one of the four accepted
		/// modifier codes. The key code is not checked.
		/// </summary>
		internal DisabledKey(int keyCode, int modifier)
		{
			this.m_keyCode = keyCode;
			if (!IsModifierCodeValid(modifier))
			{
				throw new ArgumentException(modifier.ToString(System.Globalization.CultureInfo.CurrentCulture) + " modifier is not valid.");
			}
			this.m_modifier = modifier;
		}
		#endregion

		public override bool Equals(object obj)
		{
			if (obj == null)
			{
				return false;
			}

			DisabledKey key = obj as DisabledKey;
			if (key == null)
			{
				return false;
			}
			if (Object.ReferenceEquals(this, obj))
			{
				return true;
			}

			return (this.KeyCode == key.KeyCode && this.Modifier == key.Modifier);
		}

		public override int GetHashCode()
		{
		   // An int hashes to its own value, so key 65 with modifier 2 gives 65 ^ (2 << 16) = 65 ^
		   // 131072 = 131137.
		   return m_keyCode.GetHashCode() ^ (m_modifier.GetHashCode() << 16);
		}
	}
}
