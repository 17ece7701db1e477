using Hid;

namespace CALTERIX.SAA {
  public partial class SMBusAdapter {
  }

}
