using System.Runtime.CompilerServices;
using System.Windows.Forms;

namespace _022121_00_R10_00;

public partial class Form1 : Form
{
	internal virtual TextBox TB_Cal_52
	{
		get
		{
			return _TB_Cal_52;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_52 = value;
		}
	}

	internal virtual Label LB_Cal_50
	{
		get
		{
			return _LB_Cal_50;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_50 = value;
		}
	}

	internal virtual Label LB_Cal_48
	{
		get
		{
			return _LB_Cal_48;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_48 = value;
		}
	}

	internal virtual TextBox TB_Cal_50
	{
		get
		{
			return _TB_Cal_50;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_50 = value;
		}
	}

	internal virtual TextBox TB_Cal_46
	{
		get
		{
			return _TB_Cal_46;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_46 = value;
		}
	}

	internal virtual TextBox TB_Cal_45
	{
		get
		{
			return _TB_Cal_45;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_45 = value;
		}
	}

	internal virtual TextBox TB_Cal_44
	{
		get
		{
			return _TB_Cal_44;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_44 = value;
		}
	}

	internal virtual TextBox TB_Cal_47
	{
		get
		{
			return _TB_Cal_47;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_47 = value;
		}
	}

	internal virtual Label LB_Cal_46
	{
		get
		{
			return _LB_Cal_46;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_46 = value;
		}
	}

	internal virtual Label LB_Cal_44
	{
		get
		{
			return _LB_Cal_44;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_44 = value;
		}
	}

	internal virtual Label LB_Cal_45
	{
		get
		{
			return _LB_Cal_45;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_45 = value;
		}
	}

	internal virtual Label LB_Cal_47
	{
		get
		{
			return _LB_Cal_47;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_47 = value;
		}
	}

	internal virtual TextBox TB_Cal_42
	{
		get
		{
			return _TB_Cal_42;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_42 = value;
		}
	}

	internal virtual TextBox TB_Cal_41
	{
		get
		{
			return _TB_Cal_41;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_41 = value;
		}
	}

	internal virtual TextBox TB_Cal_40
	{
		get
		{
			return _TB_Cal_40;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_40 = value;
		}
	}

	internal virtual TextBox TB_Cal_38
	{
		get
		{
			return _TB_Cal_38;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_38 = value;
		}
	}

	internal virtual TextBox TB_Cal_35
	{
		get
		{
			return _TB_Cal_35;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_35 = value;
		}
	}

	internal virtual TextBox TB_Cal_43
	{
		get
		{
			return _TB_Cal_43;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_43 = value;
		}
	}

	internal virtual TextBox TB_Cal_39
	{
		get
		{
			return _TB_Cal_39;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_39 = value;
		}
	}

	internal virtual TextBox TB_Cal_37
	{
		get
		{
			return _TB_Cal_37;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_37 = value;
		}
	}

	internal virtual Label LB_Cal_42
	{
		get
		{
			return _LB_Cal_42;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_42 = value;
		}
	}

	internal virtual Label LB_Cal_40
	{
		get
		{
			return _LB_Cal_40;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_40 = value;
		}
	}

	internal virtual Label LB_Cal_38
	{
		get
		{
			return _LB_Cal_38;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_38 = value;
		}
	}

	internal virtual Label LB_Cal_41
	{
		get
		{
			return _LB_Cal_41;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_41 = value;
		}
	}

	internal virtual Label LB_Cal_43
	{
		get
		{
			return _LB_Cal_43;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_43 = value;
		}
	}

	internal virtual Label LB_Cal_39
	{
		get
		{
			return _LB_Cal_39;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_39 = value;
		}
	}

	internal virtual Label LB_Cal_37
	{
		get
		{
			return _LB_Cal_37;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_37 = value;
		}
	}

	internal virtual Label LB_Cal_35
	{
		get
		{
			return _LB_Cal_35;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_35 = value;
		}
	}

	internal virtual Label LB_Cal_33
	{
		get
		{
			return _LB_Cal_33;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_33 = value;
		}
	}

	internal virtual TextBox TB_Cal_32
	{
		get
		{
			return _TB_Cal_32;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_32 = value;
		}
	}

	internal virtual Label LB_Cal_36
	{
		get
		{
			return _LB_Cal_36;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_36 = value;
		}
	}

	internal virtual TextBox TB_Cal_33
	{
		get
		{
			return _TB_Cal_33;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_33 = value;
		}
	}

	internal virtual TextBox TB_Cal_36
	{
		get
		{
			return _TB_Cal_36;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_36 = value;
		}
	}

	internal virtual Label LB_Cal_34
	{
		get
		{
			return _LB_Cal_34;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_34 = value;
		}
	}

	internal virtual Label LB_Cal_32
	{
		get
		{
			return _LB_Cal_32;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_32 = value;
		}
	}

	internal virtual TextBox TB_Cal_34
	{
		get
		{
			return _TB_Cal_34;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_34 = value;
		}
	}

	internal virtual TextBox TB_Cal_30
	{
		get
		{
			return _TB_Cal_30;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_30 = value;
		}
	}

	internal virtual TextBox TB_Cal_29
	{
		get
		{
			return _TB_Cal_29;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_29 = value;
		}
	}

	internal virtual TextBox TB_Cal_28
	{
		get
		{
			return _TB_Cal_28;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_28 = value;
		}
	}

	internal virtual TextBox TB_Cal_31
	{
		get
		{
			return _TB_Cal_31;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_31 = value;
		}
	}

	internal virtual Label LB_Cal_30
	{
		get
		{
			return _LB_Cal_30;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_30 = value;
		}
	}

	internal virtual Label LB_Cal_28
	{
		get
		{
			return _LB_Cal_28;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_28 = value;
		}
	}

	internal virtual Label LB_Cal_29
	{
		get
		{
			return _LB_Cal_29;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_29 = value;
		}
	}

	internal virtual Label LB_Cal_31
	{
		get
		{
			return _LB_Cal_31;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_31 = value;
		}
	}

	internal virtual TextBox TB_Cal_26
	{
		get
		{
			return _TB_Cal_26;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_26 = value;
		}
	}

	internal virtual TextBox TB_Cal_25
	{
		get
		{
			return _TB_Cal_25;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_25 = value;
		}
	}

	internal virtual TextBox TB_Cal_24
	{
		get
		{
			return _TB_Cal_24;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_24 = value;
		}
	}

	internal virtual TextBox TB_Cal_22
	{
		get
		{
			return _TB_Cal_22;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_22 = value;
		}
	}

	internal virtual TextBox TB_Cal_19
	{
		get
		{
			return _TB_Cal_19;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_19 = value;
		}
	}

	internal virtual TextBox TB_Cal_27
	{
		get
		{
			return _TB_Cal_27;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_27 = value;
		}
	}

	internal virtual TextBox TB_Cal_23
	{
		get
		{
			return _TB_Cal_23;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_23 = value;
		}
	}

	internal virtual TextBox TB_Cal_21
	{
		get
		{
			return _TB_Cal_21;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_21 = value;
		}
	}

	internal virtual Label LB_Cal_26
	{
		get
		{
			return _LB_Cal_26;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_26 = value;
		}
	}

	internal virtual Label LB_Cal_24
	{
		get
		{
			return _LB_Cal_24;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_24 = value;
		}
	}

	internal virtual Label LB_Cal_22
	{
		get
		{
			return _LB_Cal_22;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_22 = value;
		}
	}

	internal virtual Label LB_Cal_25
	{
		get
		{
			return _LB_Cal_25;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_25 = value;
		}
	}

	internal virtual Label LB_Cal_27
	{
		get
		{
			return _LB_Cal_27;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_27 = value;
		}
	}

	internal virtual Label LB_Cal_23
	{
		get
		{
			return _LB_Cal_23;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_23 = value;
		}
	}

	internal virtual Label LB_Cal_21
	{
		get
		{
			return _LB_Cal_21;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_21 = value;
		}
	}

	internal virtual Label LB_Cal_19
	{
		get
		{
			return _LB_Cal_19;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_19 = value;
		}
	}

	internal virtual Label LB_Cal_17
	{
		get
		{
			return _LB_Cal_17;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_17 = value;
		}
	}

	internal virtual TextBox TB_Cal_16
	{
		get
		{
			return _TB_Cal_16;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_16 = value;
		}
	}

	internal virtual Label LB_Cal_20
	{
		get
		{
			return _LB_Cal_20;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_20 = value;
		}
	}

	internal virtual TextBox TB_Cal_17
	{
		get
		{
			return _TB_Cal_17;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_17 = value;
		}
	}

	internal virtual TextBox TB_Cal_20
	{
		get
		{
			return _TB_Cal_20;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_20 = value;
		}
	}

	internal virtual Label LB_Cal_18
	{
		get
		{
			return _LB_Cal_18;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_18 = value;
		}
	}

	internal virtual Label LB_Cal_16
	{
		get
		{
			return _LB_Cal_16;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_16 = value;
		}
	}

	internal virtual TextBox TB_Cal_18
	{
		get
		{
			return _TB_Cal_18;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_18 = value;
		}
	}

	internal virtual TextBox TB_Cal_14
	{
		get
		{
			return _TB_Cal_14;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_14 = value;
		}
	}

	internal virtual TextBox TB_Cal_13
	{
		get
		{
			return _TB_Cal_13;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_13 = value;
		}
	}

	internal virtual TextBox TB_Cal_12
	{
		get
		{
			return _TB_Cal_12;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_12 = value;
		}
	}

	internal virtual TextBox TB_Cal_15
	{
		get
		{
			return _TB_Cal_15;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_TB_Cal_15 = value;
		}
	}

	internal virtual Label LB_Cal_14
	{
		get
		{
			return _LB_Cal_14;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_LB_Cal_14 = value;
		}
	}
}
