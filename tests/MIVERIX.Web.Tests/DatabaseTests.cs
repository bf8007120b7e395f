using System;
using System.IO;
using System.Text;
using System.Xml;
using MIVERIX.Operational.Authorisation;
using MIVERIX.Operational.Data;
using MIVERIX.SYVELIN.Entities.Profile;
using Xunit;

/// <summary>The main database through the classes the pages call.</summary>
public class DatabaseTests
{
    static Guid LoginAs(string user)
    {
        Guid sid;
        UserInfo info;
        Assert.Equal(Account.enLoginStatus.loginSuccessfuly, new Account().login(user, "pw", out sid, out info));
        return sid;
    }

    static XmlDocument Load(Stream stream)
    {
        XmlDocument doc = new XmlDocument();
        doc.Load(stream);
        return doc;
    }

    [Fact]
    public void LicenceKeyIsRefusedAndLeavesTheSystemUnregistered()
    {
        Site.Register(false);
        Assert.False(Account.SaveRegistrationKey("ANY-KEY-0000"));
        Assert.False(Account.IsSystemRegistered());
        Guid sid;
        UserInfo info;
        Assert.Equal(Account.enLoginStatus.systenNotRegistered, new Account().login("admin", "admin", out sid, out info));
    }

    [Fact]
    public void SessionValidatesGivesTheUsersInfoAndEndsAtLogout()
    {
        Site.Register(true);
        string user = Site.NewUser(4);
        Guid sid = LoginAs(user);
        Assert.True(Account.validateSession(sid));
        UserInfo info = Account.getUserInfo(sid);
        Assert.Equal(user, info.UserName);
        Assert.Equal(4, info.UserType);
        new Account().logout(sid);
        Assert.False(Account.validateSession(sid));
    }

    [Fact]
    public void ProfileIsSavedListedUpdatedAndDeleted()
    {
        Site.Register(true);
        Guid sid = LoginAs(Site.NewUser(0));
        Profile profiles = new Profile(sid);
        string name = "P" + Guid.NewGuid().ToString("N");

        XmlDocument save = new XmlDocument();
        save.LoadXml("<Profiles><Profile Status=\"4\" Description=\"first\"/></Profiles>");
        ((XmlElement)save.DocumentElement.FirstChild).SetAttribute("Name", name);
        int id = Convert.ToInt32(profiles.save(save));

        string filter = "<Request><Filter><Attribute FieldName=\"Name\" Value=\"" + name + "\" DataType=\"String\" ValueOp=\"1\"/></Filter></Request>";
        XmlDocument list = Load(profiles.getEntity(new MemoryStream(Encoding.UTF8.GetBytes(filter))));
        Assert.Equal(id.ToString(), ((XmlElement)list.DocumentElement.SelectSingleNode("*[@Name='" + name + "']")).GetAttribute("Id"));
        Assert.Single(list.DocumentElement.SelectNodes("*"));

        save.LoadXml("<Profiles><Profile Status=\"2\" Id=\"" + id + "\" Description=\"second\"/></Profiles>");
        Assert.Equal(id, Convert.ToInt32(profiles.save(save)));
        XmlElement read = Load(profiles.getEntityExtended(id)).DocumentElement;
        Assert.Equal("second", read.GetAttribute("Description"));
        Assert.Equal(name, read.GetAttribute("Name"));

        profiles.delete(null, id);
        Assert.Equal(string.Empty, Load(profiles.getEntityExtended(id)).DocumentElement.GetAttribute("Id"));
    }

    [Fact]
    public void UserDataIsSavedAndReadBack()
    {
        Site.Register(true);
        Guid sid = LoginAs(Site.NewUser(2));
        Assert.Null(UserData.getData2(sid, "Layout"));
        UserData.save(sid, "Layout", "<L A=\"1\"/>");
        UserData.save(sid, "Layout", "<L A=\"2\"/>");
        Assert.Equal("<L A=\"2\"/>", UserData.getData2(sid, "Layout"));
    }
}
