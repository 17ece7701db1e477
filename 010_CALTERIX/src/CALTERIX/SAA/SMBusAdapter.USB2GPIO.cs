using Com.Elbetec;

namespace CALTERIX.SAA {
  public partial class SMBusAdapter {
  }

}
