# Stand-in for the Windows CE surroundings of the instrument (sourced by bash, e.g. by ./run):
# the app folder \SDMemory\ADP400, the registry keys start-up reads, the native DLLs
# (stubs/device) and the programs the code starts (stubs/bin).

ADP400_STUBS="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
ADP400_APPDIR=/SDMemory/ADP400

make -s -C "$ADP400_STUBS/device" >&2    # builds them when missing or older than their source

mkdir -p "$ADP400_APPDIR/Databases" "$ADP400_APPDIR/User" "$ADP400_APPDIR/Temp"

# Programs the code starts by their Windows CE path; the others (conmanclient2.exe, cmaccept.exe) are found on PATH.
mkdir -p /Windows /SDMemory/Tools
ln -sf "$ADP400_STUBS/bin/cerdisp.exe" /Windows/cerdisp.exe
ln -sf "$ADP400_STUBS/bin/Software Update.exe" "/SDMemory/Tools/Software Update.exe"
ln -sf "$ADP400_STUBS/bin/Hardware-Test.exe" /SDMemory/Tools/Hardware-Test.exe

export LANG=C
export MONO_IOMAP=all
export LD_PRELOAD="$ADP400_STUBS/device/libptyshim.so${LD_PRELOAD:+:$LD_PRELOAD}"
export LD_LIBRARY_PATH="$ADP400_STUBS/device${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
export MONO_REGISTRY_PATH=/SDMemory/registry
export PATH="$ADP400_STUBS/bin:$PATH"
export ADP400_PRINTER="${ADP400_PRINTER:-$ADP400_APPDIR/printer.out}"

# Mono keeps each registry key as a values.xml in a lower-case folder; HKLM under
# $MONO_REGISTRY_PATH/LocalMachine, HKCU under ~/.mono/registry/CurrentUser.
# A key is written only when missing, so what the program stores there stays.
adp400_regkey() {    # adp400_regkey FOLDER 'name|type|value' ...
    local dir="$1" v n t x
    shift
    [ -f "$dir/values.xml" ] && return
    mkdir -p "$dir"
    {
        echo "<values>"
        for v in "$@"; do
            IFS='|' read -r n t x <<< "$v"
            echo "<value name=\"$n\""
            echo "type=\"$t\">$x</value>"
        done
        echo "</values>"
    } > "$dir/values.xml"
}
adp400_hklm="$MONO_REGISTRY_PATH/LocalMachine"
adp400_hkcu="$HOME/.mono/registry/CurrentUser"
adp400_regkey "$adp400_hklm/ident" 'Name|string|' 'SerialNos|string|' 'FPGAFILENAME|string|\sdmemory\firmware\fpga.rbf'
adp400_regkey "$adp400_hklm/comm/ftpd" 'UseAuthentication|int|1' 'AllowAnonymous|int|0' 'AllowAnonymousUpload|int|0' \
    'BaseDir|string|\SDMemory\ADP400' 'DefaultDir|string|\SDMemory\ADP400\User'
adp400_regkey "$adp400_hklm/comm/enet1/parms/tcpip" 'EnableDHCP|int|0'
adp400_regkey "$adp400_hklm/system/currentcontrolset/control/layouts/00000409" 'Layout Text|string|US'
adp400_regkey "$adp400_hkcu/keyboard layout/preload" '|string|00000409'
adp400_regkey "$adp400_hkcu/controlpanel/keybd" 'RepeatRate|string|0'
unset adp400_hklm adp400_hkcu
