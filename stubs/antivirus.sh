#!/bin/sh
# Stand-in for the installed antivirus, which the programs find in the registry.
# Usage: antivirus.sh NT|95 VERSION FOLDER [AllowUnload=YES|NO] [InstallRunLen=N]
# Writes HKLM SOFTWARE\Sophos\SweepNT (or Sweep95) with Version, Path and, when given,
# InstallRunLen (setup in progress) into Mono's registry under $MONO_REGISTRY_PATH, and makes
# FOLDER. For 95 it also writes FOLDER/INTERCHK.CFG ([InterCheckGlobal] AllowUnload, NO unless
# given), puts InterCheck's ICWIN95.EXE there (-UNLOAD stops ICSUPP95 only when AllowUnload is
# YES, -SILENT starts it) and starts the ICSUPP95 process.
set -e
[ $# -ge 3 ] && [ -n "$MONO_REGISTRY_PATH" ] || { sed -n 3p "$0" >&2; exit 2; }
layout=$1 version=$2 folder=$(realpath -m "$3")
shift 3
allow=NO runlen=
for a do
    case "$a" in
        AllowUnload=*) allow=${a#*=} ;;
        InstallRunLen=*) runlen=${a#*=} ;;
    esac
done
key=$MONO_REGISTRY_PATH/LocalMachine/software/sophos
rm -rf "$key"
mkdir -p "$key/sweep$(echo "$layout" | tr A-Z a-z)" "$folder"
{
    echo "<values>"
    echo "<value name=\"Version\" type=\"string\">$version</value>"
    echo "<value name=\"Path\" type=\"string\">$folder</value>"
    [ -z "$runlen" ] || echo "<value name=\"InstallRunLen\" type=\"int\">$runlen</value>"
    echo "</values>"
} > "$key/sweep$(echo "$layout" | tr A-Z a-z)/values.xml"
pkill -x ICSUPP95 || true
[ "$layout" = 95 ] || exit 0
printf '[InterCheckGlobal]\nAllowUnload=%s\n' "$allow" > "$folder/INTERCHK.CFG"
cp /bin/sleep "$folder/ICSUPP95"
cat > "$folder/ICWIN95.EXE" <<'END'
#!/bin/sh
# Stand-in for InterCheck's ICWIN95.EXE, made by stubs/antivirus.sh.
dir=$(dirname "$(echo "$0" | tr '\\' /)")
case "$1" in
    -UNLOAD) grep -qi '^ *AllowUnload *= *YES' "$dir/INTERCHK.CFG" && pkill -x ICSUPP95 ;;
    -SILENT) if ! pgrep -x ICSUPP95 >/dev/null; then
                 setsid sh -c "'$dir/ICSUPP95' infinity; :" >/dev/null 2>&1 &
                 until pgrep -x ICSUPP95 >/dev/null; do sleep 0.1; done
             fi ;;
esac
exit 0
END
chmod +x "$folder/ICWIN95.EXE"
"$folder/ICWIN95.EXE" -SILENT
