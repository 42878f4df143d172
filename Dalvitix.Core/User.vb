''' <summary>
''' Extends BaseUser with a Container reference and keeps the password lowercase whenever it is
''' stored or read. The digest properties hash that lowercase text through Functions.Current and
''' lowercase the result; DisplayName falls back from NickName to Name.
''' </summary>
Public MustInherit Class User
	Inherits Dalvitix.Core.BaseUser
	Sub New(ByVal Container As Container)
		Me.Container = Container
	End Sub
	Public Container As Container
#Region " lowercase password string "
	''' <summary>
	''' Both value.ToLower and MyBase.Password.ToLower throw on Nothing, so this property needs a
	''' non-Nothing string in both directions.
	''' </summary>
	Public Overrides Property Password() As String
		Get
			Return MyBase.Password.ToLower
		End Get
		Set(ByVal value As String)
			MyBase.Password = value.ToLower
		End Set
	End Property
	''' <summary>
	''' Because the getter already lowercases, two passwords that differ only in letter case give
	''' the same digest.
	''' </summary>
	Public Overridable ReadOnly Property PassWord_SHA512() As String
		Get
			Return Dalvitix.Common.Functions.Current.SHA512(Me.Password.ToLower).ToLower
		End Get
	End Property
	Public Overridable ReadOnly Property PassWord_SHA256() As String
		Get
			Return Dalvitix.Common.Functions.Current.SHA256(Me.Password.ToLower).ToLower
		End Get
	End Property
	Public Overridable ReadOnly Property PassWord_MD5() As String
		Get
			Return Dalvitix.Common.Functions.Current.MD5(Me.Password.ToLower).ToLower
		End Get
	End Property
	Public Overridable ReadOnly Property DisplayName() As String
		Get
			If String.IsNullOrEmpty(Me.NickName) Then
				Return Me.Name
			End If
			Return Me.NickName
		End Get
	End Property
	Public Overridable ReadOnly Property PassWord_SHA1() As String
		Get
			Return Dalvitix.Common.Functions.Current.SHA1(Me.Password.ToLower).ToLower
		End Get
	End Property
#End Region
End Class
