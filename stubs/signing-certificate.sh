#!/usr/bin/env bash
# Stand-in for the smart card that holds the signer's certificate, a device this machine lacks:
# makes a self-signed certificate fit for signing and time-stamping, puts it with its private key
# into Mono's user store (My) and trusts it (Trust). Its .cer goes to the folder given (default .),
# for the time-stamp client. Run again, it replaces the certificate that it made before.
set -euo pipefail
out=${1:-.}
subject="CN=PrinoRen Signer"
for store in My Trust; do
  for hash in $(certmgr -list -c "$store" | awk -v s="$subject" \
      '/Subject Name:/ { sub(/.*Subject Name: */, ""); name = $0 } /Unique Hash:/ && name == s { print $3 }'); do
    certmgr -del -c "$store" "$hash" >/dev/null
  done
done
work=$(mktemp -d)
openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/$subject" -keyout "$work/key.pem" -out "$work/cert.pem" \
  -addext "keyUsage=critical,digitalSignature,nonRepudiation" -addext "extendedKeyUsage=critical,timeStamping" 2>/dev/null
openssl x509 -in "$work/cert.pem" -outform DER -out "$out/prinoren-signer.cer"
# Mono reads only the older PKCS#12 algorithms.
openssl pkcs12 -export -in "$work/cert.pem" -inkey "$work/key.pem" -out "$work/signer.pfx" -passout pass:prinoren \
  -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1
certmgr -add -c My "$out/prinoren-signer.cer" >/dev/null
certmgr -importKey -c -p prinoren My "$work/signer.pfx" >/dev/null
certmgr -add -c Trust "$out/prinoren-signer.cer" >/dev/null
rm -rf "$work"
echo "Signing certificate in Mono's user store; its .cer: $out/prinoren-signer.cer"
