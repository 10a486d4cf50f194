// Namespaces the screens import (frmExaminee, frmExportANS) and take nothing from.
namespace ObraBex.Tools { }
namespace ObraBex.ExamDB { }
