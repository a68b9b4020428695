#!/usr/bin/env bash
# Stand-in for the UZI pass, the smart card (with its middleware) that holds a person's
# certificates on Windows. For the name given it makes two self-signed RSA test certificates,
# CN=<name>, valid from now for a year: one with key usage digitalSignature only (TA) and one with
# nonRepudiation only (EH). Each goes with its private key into the current user's store "MY" as
# Mono keeps it, and into the user's Trust store so that the chain check in verifying accepts it.
# Running it again for the same name replaces that name's certificates.
# Use: bash stubs/uzipas.sh "<name>"
set -euo pipefail
name="${1:?Use: bash stubs/uzipas.sh \"<name>\"}"
store="${XDG_CONFIG_HOME:-$HOME/.config}/.mono/certs"
work="$(mktemp -d)"
trap 'rm -rf "$work"' EXIT
mkdir -p "$store/MY" "$store/Trust"

for cer in "$store/MY"/*.cer "$store/Trust"/*.cer; do
    if [ -f "$cer" ] && [ "$(openssl x509 -inform DER -in "$cer" -noout -subject -nameopt utf8,sep_comma_plus)" = "subject=CN=$name" ]; then
        rm -f "$cer"
    fi
done

for usage in digitalSignature nonRepudiation; do
    # Mono's X509Certificate2 can drop a private key whose d or CRT values (p, q, dp, dq, qinv)
    # are shorter than their full length (a few keys in a hundred): make keys until d has all 256
    # bytes and the others 128.
    until openssl genrsa -traditional -out "$work/$usage.key" 2048 2>/dev/null &&
        openssl asn1parse -in "$work/$usage.key" | awk -F: '/INTEGER/ { n++; b = length($NF) / 2 } n == 4 && b < 256 || n > 4 && b < 128 { bad = 1 } END { exit bad }'; do :; done
    openssl req -x509 -key "$work/$usage.key" -days 365 -subj "/CN=$name" \
        -addext "keyUsage=critical,$usage" -out "$work/$usage.pem"
    openssl x509 -in "$work/$usage.pem" -outform DER -out "$work/$usage.cer"
    openssl pkcs12 -export -legacy -inkey "$work/$usage.key" -in "$work/$usage.pem" -passout pass:uzipas -out "$work/$usage.pfx"
    # certmgr knows the store "My" only: it writes the file under Mono's own name in a scratch
    # folder, and that file moves into "MY", the store the program opens.
    XDG_CONFIG_HOME="$work" certmgr -add -c My "$work/$usage.cer" >/dev/null
    mv "$work/.mono/certs/My/"*.cer "$store/MY/"
    certmgr -add -c Trust "$work/$usage.cer" >/dev/null
    certmgr -importKey -c -p uzipas My "$work/$usage.pfx" >/dev/null
done
echo "UZI-pas voor CN=$name in de store MY gezet."
