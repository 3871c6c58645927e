Partial Public Module RainbowAi

End Module
